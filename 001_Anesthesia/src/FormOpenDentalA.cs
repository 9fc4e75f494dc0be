/*
 * Hidden helper form that adds an anesthesia menu to the OpenDental main window and supplies
 * static hooks for host objects such as procedures, sheet fields, print pages and the chart
 * module. Load_end must run first: it builds the single shared instance in formOpenDentalA, moves
 * the auto-updater icon onto the host, seeds the anesthpreference row, syncs the stored version,
 * checks the TurboActivate license and applies the user's skin. The menu handlers re-check the
 * license before opening the anesthetic record forms. The lock helpers (LockNote, GetProcLock,
 * GetLockingWorkstation, ReleaseProcLock) share the anesthproclock table, filtered by the host's
 * current patient. Most state lives in static fields, so every static member reads the same
 * instance, patient and flags.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing.Printing;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Data;
using System.Drawing.Imaging;
using System.Threading;
using System.Reflection;
using ActivityMonitor;
using System.Text.RegularExpressions;
using OpenDental;
using OpenDental.UI;
using OpenDentBusiness;
using SkinSoft.VisualStyler;
using System.Data.SqlClient;
using MySql.Data.MySqlClient;
using CodeBase;
using Anesthesia;
using System.Net;
using System.Web;
using wyDay.TurboActivate;
using wyDay.Controls;

namespace Anesthesia
{
    /// <summary>
	/// Summary description for FormOpenDental.
	/// </summary>
	public class FormOpenDentalA:System.Windows.Forms.Form {
		
		private System.ComponentModel.IContainer components; // Required designer variable.
		/// <summary>
		/// The one instance created by Load_end; static methods reach menu items, the updater and
		/// the styler through it, so they need Load_end to have run first.
		/// </summary>
		private static FormOpenDentalA formOpenDentalA;
		public static ContrChartA contrChartA;
		public static OpenDental.ContrChart ContrChart;
		public static OpenDental.FormOpenDental formOpenDentalSender;
        public System.Windows.Forms.MenuItem menuItemTest;
        public System.Windows.Forms.MenuItem menuItemIdeaPacks;
		public System.Windows.Forms.MenuItem menuItemAnesthesia;
		public System.Windows.Forms.MenuItem menuItemAnestheticRecord;
        public System.Windows.Forms.MenuItem menuItemAnestheticRecordGA;
        public System.Windows.Forms.MenuItem menuItemSelectVSM;
		public System.Windows.Forms.MenuItem menuItemSeparator;
        public System.Windows.Forms.MenuItem menuItemAnesthLocations;
        public System.Windows.Forms.MenuItem menuItemAnesthProvLocations;
        public System.Windows.Forms.MenuItem menuItemAnesthSuppl;
        public System.Windows.Forms.MenuItem menuItemAnesthMedsInventory;
        public System.Windows.Forms.MenuItem menuItemAnesthPrintGroupedRxs;
		public System.Windows.Forms.MenuItem menuItemSeparator1;
        public System.Windows.Forms.MenuItem menuItemSkins;
        public System.Windows.Forms.MenuItem menuItemSeparator2;
        public System.Windows.Forms.MenuItem menuItemLicensing;
        public System.Windows.Forms.MenuItem menuItemCheckForUpdates;
        public System.Windows.Forms.MenuItem menuItemPreferences;
        public System.Windows.Forms.MenuItem menuItemAbout;
        public System.Windows.Forms.MenuItem menuItemSupportInfo;
        public System.Windows.Forms.MenuItem menuItemBackUp;
        public System.Windows.Forms.MenuItem menuItemTools;
        public System.Windows.Forms.MenuItem menuItemPrintScreen;
        public System.Windows.Forms.MenuItem menuItem1;
        public System.Windows.Forms.MenuItem menuItemAuditTrail;
		public System.Windows.Forms.MenuItem menuItemDataBaseMaintenance;
		public System.Windows.Forms.MenuItem menuItemAging;
		public System.Windows.Forms.MenuItem menuItemFinanceCharge;
		public System.Windows.Forms.MenuItem menuItemRepeatingCharges;
		public System.Windows.Forms.MenuItem menuItemTranslation;
		public System.Windows.Forms.MenuItem menuItemScreening;
		public System.Windows.Forms.MenuItem menuItemTerminal;
		public System.Windows.Forms.MenuItem menuItemTerminalManager;
		public System.Windows.Forms.MenuItem menuItemReqStudents;
		public System.Windows.Forms.MenuItem menuItemCustomerManage;
		public System.Windows.Forms.MenuItem menuItemMobileSync;
		/// <summary>
		/// Patient loaded from the host's current patient number; reloaded by Load_end, the Print
		/// Grouped Rxs handler and the Preferences handler.
		/// </summary>
		public static OpenDentBusiness.Patient PatCur;
		public static long CurPatNum;
		
		/// <summary>
		/// Patient number captured when an anesthetic record form is opened; 0 means the host had
		/// no patient selected.
		/// </summary>
		public static long patNum;
		/// <summary>
		/// Result of the last TurboActivate activation check; the licensing handlers flip it along
		/// with the menu text.
		/// </summary>
		public static bool isActivated;
		/// <summary>
		/// Set from this computer's PC preference; true skips the splash screen before an
		/// anesthetic record opens.
		/// </summary>
		public static bool isHidden;
        public int useTrial;
        public bool disposing = false;
        public static string thisPCName;
		
		public static AppDomain domainAnesthesia;
        /// <summary>
        /// Note parts split on the "\n+-+\n" delimiter by the note-fix methods, kept in static
        /// fields between calls.
        /// </summary>
        public static string beforeDelim, afterDelim;
        /// <summary>
        /// When true, the next ReleaseProcLock call leaves the lock row alone; both overloads reset
        /// it to false afterward.
        /// </summary>
        public static bool keepProcLocked;

        /// <summary>
        /// Chart control created in Load_end and refreshed by the single-procedure ReleaseProcLock
        /// overload.
        /// </summary>
        public static OpenDental.ContrChart contrChart;
        public static OpenDental.ContrChart contrChart2;
        public static OpenDental.FormOpenDental formOD;
        public static ActivityMonitor.ActivityMonitor _am;
        public static bool isResumed = false;
        public static double warnMins;
        public wyDay.Controls.AutomaticUpdater automaticUpdater1;
        public static double logOffMins;
		public bool needsReactivate;
        /// <summary>
        /// Trial flags used by ShowTrial: a verified trial counted for the whole system instead of
        /// per user.
        /// </summary>
        private readonly wyDay.TurboActivate.TA_Flags trialFlags = wyDay.TurboActivate.TA_Flags.TA_SYSTEM | wyDay.TurboActivate.TA_Flags.TA_VERIFIED_TRIAL;

        public static bool isGenuine;
        public static bool logOff = true;
        /// <summary>
        /// One shared TurboActivate object that every activation, genuineness, trial and
        /// feature-value call goes through.
        /// </summary>
        public readonly static TurboActivate turboActivate = new TurboActivate("YOUR_TURBOACTIVATE_GUID");
        /// <summary>
        /// Passed to IsGenuine in Load_end: how many days may pass between online genuineness
        /// checks.
        /// </summary>
        private const uint DaysBetweenChecks = 90;
        /// <summary>
        /// Passed to IsGenuine in Load_end: the number of days of grace allowed when a check cannot
        /// complete.
        /// </summary>
        private const uint GracePeriodLength = 14;
        private static IsGenuineResult gracePeriod;
        /// <summary>
        /// Parsed from the "license_expires" feature; it keeps its default DateTime.MinValue if
        /// reading or parsing fails.
        /// </summary>
        public static DateTime licenseExpiresDate;
        /// <summary>
        /// Set by Load_end when the expiry date is before today; the record handlers refuse to open
        /// while it is true.
        /// </summary>
        public static bool licenseExpired;
        /// <summary>
        /// True from the start of Load_end until ToggleBackupMenuItem finishes; RemoveMenuItem
        /// removes nothing while it is set.
        /// </summary>
        public static bool isStartingUp;
        public static AnesthPreference anesthPref;
        /// <summary>
        /// True once the "Backup..." item has been added to the host's Tools menu, so later toggles
        /// don't add a second one.
        /// </summary>
        public static bool runOnce;
        /// <summary>
        /// Number of items under the host's Tools menu, plus one after the backup item is added;
        /// RemoveMenuItem removes the item at this count minus one.
        /// </summary>
        public static int totalSubMenuItems;
        public static bool addedMenuRemoved;
        private static string versionNum;
        private static string versionNumMajMin;
        public static string text;
        public OpenDentBusiness.Userod userCur;
        /// <summary>
        /// Skin name loaded for the logged-in user; the Skins handler only saves a new choice when
        /// this is not null.
        /// </summary>
        public static string selectedStyle;
        private SkinSoft.VisualStyler.VisualStyler visualStyler1;
        /// <summary>
        /// User number captured in Load_end; skins are saved and loaded under this number.
        /// </summary>
        public static long loggedInUser;

		///<summary></summary>
		public FormOpenDentalA() {

			// InitializeComponent builds the menu tree, the updater and the skin styler before the
			// license checks below run.
			InitializeComponent();
            this.automaticUpdater1.UpdateSuccessful += new wyDay.Controls.SuccessHandler(this.automaticUpdater1_UpdateSuccessful);
            // Activation and genuineness are read here and read again in Load_end with the
            // grace-period settings.
            isActivated = turboActivate.IsActivated();
            isGenuine = Convert.ToBoolean(turboActivate.IsGenuine());
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			// Only the designer container is disposed here; the form itself never becomes visible
			// because its opacity is 0.
			if( disposing ) {
				if(components != null) {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#region Designer Code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormOpenDentalA));
            this.menuItemIdeaPacks = new System.Windows.Forms.MenuItem();
            this.menuItemAnesthesia = new System.Windows.Forms.MenuItem();
            this.menuItemAnestheticRecord = new System.Windows.Forms.MenuItem();
            this.menuItemAnestheticRecordGA = new System.Windows.Forms.MenuItem();
            this.menuItemSelectVSM = new System.Windows.Forms.MenuItem();
            this.menuItemSeparator = new System.Windows.Forms.MenuItem();
            this.menuItemAnesthLocations = new System.Windows.Forms.MenuItem();
            this.menuItemAnesthProvLocations = new System.Windows.Forms.MenuItem();
            this.menuItemAnesthSuppl = new System.Windows.Forms.MenuItem();
            this.menuItemAnesthMedsInventory = new System.Windows.Forms.MenuItem();
            this.menuItemAnesthPrintGroupedRxs = new System.Windows.Forms.MenuItem();
            this.menuItemSeparator1 = new System.Windows.Forms.MenuItem();
            this.menuItemLicensing = new System.Windows.Forms.MenuItem();
            this.menuItemSeparator2 = new System.Windows.Forms.MenuItem();
            this.menuItemSkins = new System.Windows.Forms.MenuItem();
            this.menuItemCheckForUpdates = new System.Windows.Forms.MenuItem();
            this.menuItemPreferences = new System.Windows.Forms.MenuItem();
            this.menuItemAbout = new System.Windows.Forms.MenuItem();
            this.menuItemSupportInfo = new System.Windows.Forms.MenuItem();
            this.menuItemTools = new System.Windows.Forms.MenuItem();
            this.menuItemBackUp = new System.Windows.Forms.MenuItem();
            this.menuItemPrintScreen = new System.Windows.Forms.MenuItem();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.menuItemAuditTrail = new System.Windows.Forms.MenuItem();
            this.menuItemDataBaseMaintenance = new System.Windows.Forms.MenuItem();
            this.menuItemAging = new System.Windows.Forms.MenuItem();
            this.menuItemFinanceCharge = new System.Windows.Forms.MenuItem();
            this.menuItemRepeatingCharges = new System.Windows.Forms.MenuItem();
            this.menuItemTranslation = new System.Windows.Forms.MenuItem();
            this.menuItemScreening = new System.Windows.Forms.MenuItem();
            this.menuItemTerminal = new System.Windows.Forms.MenuItem();
            this.menuItemTerminalManager = new System.Windows.Forms.MenuItem();
            this.menuItemReqStudents = new System.Windows.Forms.MenuItem();
            this.menuItemCustomerManage = new System.Windows.Forms.MenuItem();
            this.menuItemMobileSync = new System.Windows.Forms.MenuItem();
            this.automaticUpdater1 = new wyDay.Controls.AutomaticUpdater();
            this.visualStyler1 = new SkinSoft.VisualStyler.VisualStyler(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.automaticUpdater1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.visualStyler1)).BeginInit();
            this.SuspendLayout();
            //
            // menuItemAnesthesia
            //
            this.menuItemAnesthesia.Index = -1;
            this.menuItemAnesthesia.Text = "Anesthesia";
            this.menuItemAnesthesia.Click += new System.EventHandler(this.menuItemAnesthesia_Click);
            this.menuItemAnesthesia.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemAnestheticRecord,
            this.menuItemSelectVSM,
            this.menuItemSeparator,
            this.menuItemAnesthLocations,
            this.menuItemAnesthProvLocations,
            this.menuItemAnesthSuppl,
            this.menuItemAnesthMedsInventory,
            this.menuItemAnesthPrintGroupedRxs,
            this.menuItemSeparator1,
            this.menuItemSkins,
            this.menuItemSeparator2,
            this.menuItemLicensing,
            this.menuItemCheckForUpdates,
            this.menuItemPreferences,
		    this.menuItemAbout});
            //
            // menuItemAnestheticRecord
            //
            this.menuItemAnestheticRecord.Index = 0;
            this.menuItemAnestheticRecord.Text = "Anesthetic Record (IV)";
            this.menuItemAnestheticRecord.Click += new System.EventHandler(this.menuItemAnestheticRecord_Click);
            //
            // menuItemSelectVSM
            //
            this.menuItemSelectVSM.Index = 1;
            this.menuItemSelectVSM.Text = "Select Vital Signe Monitor";
            this.menuItemSelectVSM.Click += new System.EventHandler(this.menuItemSelectVSM_Click);
            //
            // menuItemSeparator
            //
            this.menuItemSeparator.Index = 2;
            this.menuItemSeparator.Text = "-";
            //
            // menuItemAnesthLocations
            //
            this.menuItemAnesthLocations.Index = 3;
            this.menuItemAnesthLocations.Text = "Add/Edit Locations...";
            this.menuItemAnesthLocations.Click += new System.EventHandler(this.menuItemAnesthLocations_Click);
            //
		    // menuItemAnesthProvLocations
		    //
		    this.menuItemAnesthProvLocations.Index = 4;
		    this.menuItemAnesthProvLocations.Text = "Add/Edit Provider Locations...";
            this.menuItemAnesthProvLocations.Click += new System.EventHandler(this.menuItemAnesthProvLocations_Click);
            //
		    // menuItemAnesthSuppl
		    //
		    this.menuItemAnesthSuppl.Index = 5;
		    this.menuItemAnesthSuppl.Text = "Add/Edit Suppliers...";
		    this.menuItemAnesthSuppl.Click += new System.EventHandler(this.menuItemAnesthSuppl_Click);
		    //
		    // menuItemAnesthMedsInventory
		    //
		    this.menuItemAnesthMedsInventory.Index = 6;
		    this.menuItemAnesthMedsInventory.Text = "Anesthetic Medication Inventory";
		    this.menuItemAnesthMedsInventory.Click += new System.EventHandler(this.menuItemAnesthMedsInventory_Click);
            //
		    // menuItemAnesthPrintGroupedRxs
		    //
		    this.menuItemAnesthPrintGroupedRxs.Index = 7;
		    this.menuItemAnesthPrintGroupedRxs.Text = "Print Grouped Rxs...";
		    this.menuItemAnesthPrintGroupedRxs.Click += new System.EventHandler(this.menuItemAnesthPrintGroupedRxs_Click);
            //
			// menuItemSeparator1
			//
			this.menuItemSeparator1.Index = 8;
			this.menuItemSeparator1.Text = "-";
			//
            // menuItemSkins
            // 
            this.menuItemSkins.Index = 9;
            this.menuItemSkins.Text = "Skins...";
            this.menuItemSkins.Click += new System.EventHandler(this.menuItemSkins_Click);
            //
            // menuItemSeparator2
            //
            this.menuItemSeparator2.Index = 10;
            this.menuItemSeparator2.Text = "-";
            //
            // menuItemLicensing
            //
            this.menuItemLicensing.Index = 11;
            this.menuItemLicensing.Text = "Licensing";
            this.menuItemLicensing.Click += new System.EventHandler(this.menuItemLicensing_Click);
            //
            // menuItemCheckForUpdates
            //
            this.menuItemCheckForUpdates.Index = 12;
            this.menuItemCheckForUpdates.Text = "Check for updates...";
            this.menuItemCheckForUpdates.Click += new System.EventHandler(this.menuItemCheckForUpdates_Click);
            //
            // menuItemPreferences
            //
            this.menuItemPreferences.Index = 13;
            this.menuItemPreferences.Text = "Preferences...";
            this.menuItemPreferences.Click += new System.EventHandler(this.menuItemPreferences_Click);
            //
			// menuItemAbout
			//
			this.menuItemAbout.Index = 14;
			this.menuItemAbout.Text = "About...";
            this.menuItemAbout.Click += new System.EventHandler(this.menuItemAbout_Click);
            //
            // menuItemSupportInfo
            //
            this.menuItemSupportInfo.Index = -1; // not appear under top level menuItems
            this.menuItemSupportInfo.Text = "";
            //
            // menuItemTools
            //
            this.menuItemTools.Index = -1;
            this.menuItemTools.Text = "";
            //
            // menuItemBackUp
            //
            this.menuItemBackUp.Index = -1; // Does not appear under top level menuItems
            this.menuItemBackUp.Text = "BackUp";
            this.menuItemBackUp.Click += new System.EventHandler(this.menuItemBackUp_Click);
            //
            // automaticUpdater1
            //
            this.automaticUpdater1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.automaticUpdater1.ContainerForm = this;
            this.automaticUpdater1.DaysBetweenChecks = 7;
            this.automaticUpdater1.GUID = "0f8884c5-24d9-4cf3-b8b1-b57d04342057";
            this.automaticUpdater1.Location = new System.Drawing.Point(1059, 2);
            this.automaticUpdater1.MenuItem = this.menuItemCheckForUpdates;
            this.automaticUpdater1.Name = "automaticUpdater1";
            this.automaticUpdater1.Size = new System.Drawing.Size(16, 16);
            this.automaticUpdater1.TabIndex = 0;
            this.automaticUpdater1.wyUpdateCommandline = null;
            this.automaticUpdater1.UpdateSuccessful += new wyDay.Controls.SuccessHandler(this.automaticUpdater1_UpdateSuccessful);
            //
            // visualStyler1
            //
            this.visualStyler1.HookVisualStyles = true;
            this.visualStyler1.HostForm = this;
            this.visualStyler1.License = ((SkinSoft.VisualStyler.Licensing.VisualStylerLicense)(resources.GetObject("visualStyler1.License")));
            this.visualStyler1.SkinMode = default(SkinSoft.VisualStyler.SkinMode);
            this.visualStyler1.LoadVisualStyle(null, "Office2010 (Silver).vssf");
            //
            // FormOpenDental
            //
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(124, 30);
            this.ControlBox = false;
            this.Name = "FormOpenDentalA";
			this.Opacity = 0;
            this.Load += new System.EventHandler(this.FormOpenDentalA_Load);
            ((System.ComponentModel.ISupportInitialize)(this.automaticUpdater1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.visualStyler1)).EndInit();
            this.ResumeLayout(false);
         
        }

		#endregion
        /// <summary>
        /// Set-up entry point that takes the host form. It builds the shared instance and must run
        /// before any other static member here, because they read formOpenDentalA.
        /// </summary>
        public static void Load_end(OpenDental.FormOpenDental sender, long patNum)
        {
            // The patNum parameter is not used for this lookup; the patient comes from the host's
            // static CurPatNum.
            PatCur = OpenDentBusiness.Patients.GetPat(OpenDental.FormOpenDental.CurPatNum);

            formOpenDentalA = new FormOpenDentalA();
            // With the host as Owner, the Preferences handler can cast Owner back to
            // FormOpenDental when it toggles the backup menu item.
            formOpenDentalA.Owner = (Form)sender;
            isStartingUp = true;
            contrChart = new OpenDental.ContrChart();
            // Places the updater icon 40 pixels from the host's right edge; for a host 1000 pixels
            // wide the icon sits at x = 960, y = 2.
            formOpenDentalA.automaticUpdater1.Location = new Point(sender.ClientSize.Width - 40, 2);
            // The form is shown and hidden at once. Its opacity is 0, so it never appears, and the
            // updater control is moved onto the host in between.
            formOpenDentalA.Show();
            sender.Controls.Add(formOpenDentalA.automaticUpdater1); 
            formOpenDentalA.automaticUpdater1.BringToFront();
            formOpenDentalA.Hide();


            Version assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version;
            string ver = string.Empty;
            // An empty scalar result is taken to mean anesthpreference has no row yet, so a
            // default row is inserted with the running assembly version.
            string command = "SELECT * FROM anesthpreference";
            string Str = OpenDentBusiness.DataCore.GetScalar(command);

            if (Str == string.Empty)
            {
                command = "INSERT INTO anesthpreference(TimeStandard, TimeMilitary,VersionNum) VALUES(1,0,'" + DataConnectionBase.SOut.String(assemblyVersion.ToString()) + "')";
                OpenDentBusiness.DataCore.NonQ(command);
            }

            string assemblyFullVersion = assemblyVersion.ToString();

            try
            {
                // The stored version wins when it can be read; a failed read or an empty value
                // falls back to the running assembly version.
                ver = AnesthPrefs.GetVersionNum();
   
            }
            catch
            {
               ver = assemblyVersion.ToString();
            }
           
            if (ver == string.Empty)
            {
                ver = assemblyFullVersion;
            }

            Version fullVersion = new Version(ver);

            if (assemblyVersion > fullVersion)
            {
                AnesthPrefs.UpdateVersionNum(assemblyFullVersion.ToString());
            }
            else if (assemblyVersion < fullVersion)
            {
                formOpenDentalA.automaticUpdater1.BringToFront();
                formOpenDentalA.automaticUpdater1.ForceCheckForUpdate();
            }

			try 
			{
				// Any failure of the version report, such as no network, is swallowed so start-up
				// continues.
				CheckVersionNum();
			}
			catch
			{

			}
            
			((OpenDental.FormOpenDental)sender).Menu.MenuItems.Add(formOpenDentalA.menuItemAnesthesia);
			
			// Genuine, GenuineFeaturesChanged and InternetError all count as genuine, so a machine
			// that cannot reach the activation server keeps working within the 90-day interval and
			// 14-day grace. Any other result marks the copy as not genuine.
			isActivated = turboActivate.IsActivated();
			try {
				IsGenuineResult result = turboActivate.IsGenuine(DaysBetweenChecks, GracePeriodLength, true);

                if (result == IsGenuineResult.Genuine || result == IsGenuineResult.GenuineFeaturesChanged
				    || result == IsGenuineResult.InternetError) {
					isGenuine = true;
				}
                else
                {
                    isGenuine = false;
                }
			}
			catch (TurboActivateException e) {
				// A TurboActivate error during the check ends the whole process with exit code 1
				// after the message.
				MessageBox.Show("Failed to check if activated: " + e.Message);
				//It's a good idea to quit the application here
				Environment.Exit(1);
			}
			// A copy that is not genuine starts or resumes the trial and gets the "Activate
			// License..." menu text.
			formOpenDentalA.ShowTrial(!isGenuine);
			
			try {
				// If the feature is missing or won't parse, licenseExpiresDate stays at
				// DateTime.MinValue, which is before today, so licenseExpired becomes true.
				licenseExpiresDate = Convert.ToDateTime(turboActivate.GetFeatureValue("license_expires"));
			}
			catch {
			}

			if (licenseExpiresDate < DateTime.Today) {
				licenseExpired = true;
			}
			// These texts overwrite what ShowTrial set, so the licensing item ends up describing
			// activation state rather than genuineness.
			if (isActivated) {
                formOpenDentalA.menuItemLicensing.Text = "Deactivate license for this computer...";
            }
            else
            {
			    formOpenDentalA.menuItemLicensing.Text = "Reactivate license for this computer...";
            }
			
            CheckEveryNDays();
            thisPCName = System.Environment.MachineName.ToString();
            SaveFirstUser();
            AnesthPreference tempAnesthPreference = new AnesthPreference();
            // Must follow the creation of formOpenDentalA, because it attaches that instance's
            // menuItemBackUp handler; it also clears isStartingUp.
            ToggleBackupMenuItem(sender);
            // loggedInUser must be set before loadSkin below and before the Skins handler saves a
            // choice.
            loggedInUser = Security.CurUser.UserNum;
            thisPCName = System.Environment.MachineName.ToString();
            VisualStyler.ApplySkin(formOpenDentalA);
            

            try
            {
                // A failure to load or apply the saved skin is ignored; the form keeps the default
                // style loaded in InitializeComponent.
                selectedStyle = loadSkin(loggedInUser);
                formOpenDentalA.visualStyler1.LoadVisualStyle(selectedStyle);

            }
            catch
            {
            }
            
            
        }


		/// <summary>
		/// Sets the licensing menu text; when show is true it also starts or resumes the
		/// system-wide verified trial. A TurboActivate failure here is only reported, unlike in
		/// Load_end.
		/// </summary>
		private void ShowTrial(bool show) {
		    menuItemLicensing.Text = show ? "Activate License..." : "Deactivate License";
		    if (show) {
		        uint numDays = 0;
		        try {
		            turboActivate.UseTrial(this.trialFlags, null);
		            numDays = turboActivate.TrialDaysRemaining(trialFlags);
		        }
				catch (TurboActivateException e) {
					MessageBox.Show("Failed to start the trial: " + e.Message);
				}
		    }
		}


		/// <summary>
		/// Builds a query-string URL carrying the report account credentials and passes it to
		/// PostData, which sends the version and license details.
		/// </summary>
		private static void CheckVersionNum() 
		{
			string username = "YOUR_USERNAME";
			string password = "YOUR_PASSWORD";

			string arguments = "username=" + username + "&password=" + password;
			string url = "http://licensing.example/index.dna?" + arguments;

		    PostData(url);
		}


		public static string GetResponseAsString(string URL, int timeout)
		{
			// Returns the response body decoded as UTF-8. On any failure it returns the exception
			// message instead, so the caller gets a string in both cases.
			HttpWebRequest myWebRequest = (HttpWebRequest)WebRequest.Create(URL);

			myWebRequest.AllowAutoRedirect=true;
			myWebRequest.Timeout				= 30000;
			myWebRequest.UserAgent				= "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)";
			myWebRequest.PreAuthenticate		= true;
			myWebRequest.Credentials			= CredentialCache.DefaultCredentials;
			WebResponse webResponse = null;

			try
			{
				myWebRequest.PreAuthenticate = true;
				// These network credentials replace the default credentials assigned a few lines
				// above.
				myWebRequest.Credentials = new NetworkCredential("YOUR_USERNAME", "YOUR_PASSWORD");
				
				webResponse = myWebRequest.GetResponse();
				Stream istr=webResponse.GetResponseStream();

				Encoding encode = System.Text.Encoding.GetEncoding("utf-8");
				StreamReader read = new StreamReader(istr, encode);

			
				string result = read.ReadToEnd();

				return result;
			}
			catch(Exception ex)
			{
				return ex.Message;
			}
		}
		public static void PostData(string url)
		{
			string exeNum = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
			FileVersionInfo od_info = FileVersionInfo.GetVersionInfo(exeNum + "\\OpenDental.exe");
			string od_verMajMin = od_info.FileMajorPart.ToString() + "." + od_info.FileMinorPart.ToString() + "." + od_info.FileBuildPart.ToString();
			Version easy_fullVersion = Assembly.GetExecutingAssembly().GetName().Version;
			Version easy_verMajMin = new Version(easy_fullVersion.Major, easy_fullVersion.Minor);
			versionNum = easy_fullVersion.ToString();
			versionNumMajMin = easy_verMajMin.ToString(); 
			string easy_version = versionNum;
			
			// Expect100Continue is turned off so the POST body goes out at once, without waiting
			// for an HTTP 100 reply; the request also uses HTTP 1.0.
			ServicePointManager.Expect100Continue = false;
		            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
		            request.ProtocolVersion=HttpVersion.Version10;
		           
					request.Method="POST";
		            request.AllowAutoRedirect=true;
		            request.Timeout				= 30000;
		            request.UserAgent				= "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)";
		            request.PreAuthenticate		= true;
		            request.ContentType = "application/x-www-form-urlencoded";
					request.Credentials = new NetworkCredential("YOUR_USERNAME", "YOUR_PASSWORD");

			// The product key and the OfficeName and OfficeEmail feature values are joined into
			// the form-encoded body as they are.
			string _licenseNum = turboActivate.GetPKey().ToString();
			string _officeName = turboActivate.GetFeatureValue("OfficeName");
			string _officeEmail = turboActivate.GetFeatureValue("OfficeEmail");
			string post_data = "od_versionNum=" + od_verMajMin + "&EASy_versionNum=" + easy_version + "&licensenum=" + _licenseNum + "&OfficeName=" + _officeName + "&OfficeEmail=" + _officeEmail;
		           
            // ContentLength must be set before GetRequestStream, and it is the UTF-8 byte count,
            // not the character count.
            byte[] encoded = Encoding.UTF8.GetBytes(post_data);

		            // Write the data
		            request.ContentLength = encoded.Length;
		           
		            Stream newStream = request.GetRequestStream();
		           
		            // Send the request
		            newStream.Write(encoded, 0, encoded.Length);
		            newStream.Close();
		            // Get response
		            var response = (HttpWebResponse)request.GetResponse();
		            newStream = response.GetResponseStream();
		            StreamReader sr = new StreamReader(newStream);

					// The response is read and decoded but not used; any network or HTTP error
					// thrown here reaches Load_end, which swallows it.
					string result4 = HttpUtility.UrlDecode(sr.ReadToEnd());
					result4 = HttpUtility.HtmlDecode(sr.ReadToEnd());

					sr.Close();
					newStream.Close();
		            response.Close();
        }
		
		/// <summary>
		/// Forces an update check when more than 7 days have passed since the updater's last check
		/// and the updater is idle (UpdateStepOn.Nothing). A check already in progress is never
		/// restarted.
		/// </summary>
		public static void CheckEveryNDays() {
			int numDays = 7; //Change this number to suit your program's needs.
            if ((DateTime.Now - formOpenDentalA.automaticUpdater1.LastCheckDate).TotalDays > numDays
                && formOpenDentalA.automaticUpdater1.UpdateStepOn == UpdateStepOn.Nothing)
            {
				formOpenDentalA.automaticUpdater1.ForceCheckForUpdate();
            }
		}
		#region Edit and custom menu options

        /// <summary>
        /// Opens the IV anesthetic record for the host's current patient after re-checking the
        /// license. Here isGenuine means the product key is valid.
        /// </summary>
        public void menuItemAnestheticRecord_Click(System.Object sender, System.EventArgs e)
        {
            Cursor.Current = Cursors.Default;
            isActivated = turboActivate.IsActivated();
            isGenuine = Convert.ToBoolean(turboActivate.IsProductKeyValid());
            uint numDays = 0;
            
            
            if (!isGenuine)
            {
                // Only a copy without a valid key starts or resumes the trial and reads the trial
                // days left.
                turboActivate.UseTrial(TA_Flags.TA_SYSTEM | TA_Flags.TA_VERIFIED_TRIAL, null);
                numDays = turboActivate.TrialDaysRemaining(TA_Flags.TA_SYSTEM | TA_Flags.TA_VERIFIED_TRIAL);
            }
            
            
            // An invalid key or an expired license takes this branch: it shows the expiry message
            // and resets the licensing menu text.
            if (!isGenuine || licenseExpired)
            {
                MessageBox.Show(Lan.g(this, "Your EASy license has expired. Please contact www.vendor.example to purchase a new license for your software."));
                formOpenDentalA.menuItemLicensing.Text = "Reactivate license for this computer...";
            }
            else if (numDays == 0 && !isGenuine)
            {
                MessageBox.Show(Lan.g(this, "Your EASy trial license has expired. Please contact www.vendor.example to purchase a regular license for your software."));
            }
            else if (numDays > 0 || isGenuine)
            {
                // The per-computer preference for this machine name decides whether the splash
                // screen is skipped.
                isHidden = Convert.ToBoolean(AnesthPCPrefs.CreateObject(thisPCName));
           
                if (!isHidden)
                {
                    FormSplash formSplash = new FormSplash();
                    formSplash.Show();
                    DateTime pauseStart = DateTime.Now;
                    // Waits 3.5 seconds while pumping messages with DoEvents, so the splash can
                    // paint and the UI stays responsive instead of freezing.
                    while (DateTime.Now < pauseStart.AddSeconds(3.5))
                    {
                        // just wait
                        Application.DoEvents();
                    }
                    formSplash.Dispose();
                }

                patNum = OpenDental.FormOpenDental.CurPatNum;
                AnestheticData anestheticData = new AnestheticData();
                OpenDentBusiness.Patient pat = OpenDentBusiness.Patients.GetPat(patNum);
                DialogResult result;

                // A patient number of 0 means the host has no patient selected, so no record form
                // is opened.
                if (patNum == 0)
                {
                    result = MessageBox.Show("Please select a patient", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

                // The record form gets the patient and a new, empty AnestheticData; it is modal
                // and disposed when closed.
                FormAnestheticRecord FormA = new FormAnestheticRecord(pat, anestheticData);

                FormA.ShowDialog();
                FormA.Dispose();
            }
            else
            {
                // Fallback branch: it opens the licensing flow through the shared instance, then
                // asks the user to activate.
                menuItemLicensing_Click(formOpenDentalA, e);
                MessageBox.Show(Lan.g(this, "Please activate your software. You may purchase software licenses at http://www.vendor.example"));
            }
        }


        public void menuItemPreopChecklist_Click(System.Object sender, System.EventArgs e)
        {
        }


        /// <summary>
        /// Opens the vital sign monitor selection dialog modally; no license check is made here.
        /// </summary>
        public void menuItemSelectVSM_Click(System.Object sender, System.EventArgs e)
        {
            Cursor.Current = Cursors.Default;


            FormVSMSelect FormVSMSelect2 = new FormVSMSelect();

            FormVSMSelect2.ShowDialog();
            FormVSMSelect2.Dispose();

        }

        /// <summary>
        /// General anesthesia variant of the record handler. It starts the trial unconditionally
        /// and bases the trial branches on activation rather than on key validity.
        /// </summary>
        public void menuItemAnestheticRecordGA_Click(System.Object sender, System.EventArgs e)
        {
            Cursor.Current = Cursors.Default;
            
            isActivated = turboActivate.IsActivated();
            isGenuine = Convert.ToBoolean(turboActivate.IsProductKeyValid());
            turboActivate.UseTrial(TA_Flags.TA_SYSTEM | TA_Flags.TA_VERIFIED_TRIAL, null);
            uint numDays = turboActivate.TrialDaysRemaining(TA_Flags.TA_SYSTEM | TA_Flags.TA_VERIFIED_TRIAL);
            if (!isGenuine || licenseExpired)
            {
                MessageBox.Show(Lan.g(this, "Your EASy license has expired. Please contact www.vendor.example to purchase a license for your software."));
                formOpenDentalA.menuItemLicensing.Text = "Reactivate license for this computer...";
                
            }
            else if (numDays == 0 && !isActivated)
            {
                MessageBox.Show(Lan.g(this, "Your EASy license has expired. Please contact www.vendor.example to purchase a license for your software."));
            }
            else if (numDays > 0 || isActivated)
            {
                // Same splash rule as the IV handler: skipped when this computer's preference says
                // hidden, otherwise a 3.5-second message-pumping wait.
                isHidden = Convert.ToBoolean(AnesthPCPrefs.CreateObject(thisPCName));
                if (!isHidden)
                {
                    FormSplash formSplash = new FormSplash();
                    formSplash.Show();
                    DateTime pauseStart = DateTime.Now;
                    while (DateTime.Now < pauseStart.AddSeconds(3.5))
                    {
                        // just wait
                        Application.DoEvents();
                    }
                    formSplash.Dispose();
                }
                patNum = OpenDental.FormOpenDental.CurPatNum;
                
                AnestheticData anestheticData = new AnestheticData();
                OpenDentBusiness.Patient pat = OpenDentBusiness.Patients.GetPat(patNum);

                if (patNum == 0)
                {
                    DialogResult result = MessageBox.Show("Please select a patient", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }
                FormAnestheticRecordGA FormAGA = new FormAnestheticRecordGA(pat, anestheticData);

                FormAGA.ShowDialog();
                // The record form's styler is shut down before the form is disposed.
                FormAGA.visualStyler1.Shutdown();
                FormAGA.Dispose();               
            }
            else
            {
                menuItemLicensing_Click(formOpenDentalA, e);
                MessageBox.Show(Lan.g(this, "Please activate your software. You may purchase software licenses at http://www.vendor.example"));
            }

        }

        /// <summary>
        /// Updates the IV record item's text with the patient's saved-record count. For example, 0
        /// records gives "Anesthetic Record (IV)", 1 gives "Anesthetic Record (IV) - 1 saved
        /// record" and 3 gives "... - 3 saved records".
        /// </summary>
        public static void RefreshMenuItems(System.Object sender, long patNum)
        {
            int NumberOfRecords = AnestheticRecords.GetNumberOfIVRecords(patNum);
            
            string txt = string.Empty;

            if (NumberOfRecords == 1)
            {
                // The count is queried again to build the text, so each label needs two or three
                // database reads.
                txt = " - " + AnestheticRecords.GetNumberOfIVRecords(patNum).ToString() + " saved record";
            }
            else if (NumberOfRecords > 1)
            {
                txt = " - " + AnestheticRecords.GetNumberOfIVRecords(patNum).ToString() + " saved records";
            }

            formOpenDentalA.menuItemAnestheticRecord.Text = "Anesthetic Record (IV)" + txt;
        }

	
		/// <summary>
		/// Sheet-printing hook: when the patient has no home phone, the field named "pat.HmPhone"
		/// gets the wireless phone instead. Other fields, and patients with a home phone, are left
		/// unchanged.
		/// </summary>
		public static void FixMissingPhoneNumOnRx(OpenDentBusiness.SheetPrinting sender, OpenDentBusiness.SheetField rXFields, long patNum)
        {
            OpenDentBusiness.Patient pat = OpenDentBusiness.Patients.GetPat(patNum);
            if (pat.HmPhone == string.Empty)
                if (rXFields.FieldName == "pat.HmPhone")
                    rXFields.FieldValue = pat.WirelessPhone;
        }


        /// <summary>
        /// Both numbers come from the same current user, so the save runs with a first-user value
        /// of 0 and the current user number passed twice.
        /// </summary>
        public static void SaveFirstUser() {
			long userLoggedIn = Security.CurUser.UserNum;
			long firstCurrentUser = Security.CurUser.UserNum;
            long firstUser = 0;

            if (userLoggedIn == firstCurrentUser) {
                AnesthPrefs.SaveFirstUser(firstUser, userLoggedIn, firstCurrentUser);
            }
        }
       
        /// <summary>
        /// Returns the user stored for the procedure. If the lookup throws, it falls back to the
        /// current user, which makes LockNote treat the record as this user's own.
        /// </summary>
        public static long GetFirstUser(long procNum) {
            long firstUser = 0;
            try {
                firstUser = AnesthPrefs.GetFirstUser(procNum);
            }
            catch {
                firstUser = Security.CurUser.UserNum;
            }
            return firstUser;
        }


        public static string GetFirstUserName(long procNum) {
            // A web client cannot query the database directly, so Meth.GetString forwards the call
            // to the server with the same argument.
            if (RemotingClient.RemotingRole == RemotingRole.ClientWeb)
            {
                return Meth.GetString(MethodBase.GetCurrentMethod(), procNum);
            }
            else
            {
                // Chain of lookups: the lock row's user, then that user's employee, then the
                // employee's first and last names, joined by one space.
                string command = "SELECT LoggedInUser FROM anesthproclock WHERE ProcNum = " + procNum.ToString() + " AND PatNum = " + OpenDental.FormOpenDental.CurPatNum.ToString();
                long LoggedInUserNum = Convert.ToInt64(OpenDentBusiness.DataCore.GetScalar(command));
                command = "SELECT EmployeeNum FROM userod WHERE UserNum = " + DataConnectionBase.SOut.Long(LoggedInUserNum);
                long employeeNum = Convert.ToInt64(OpenDentBusiness.DataCore.GetScalar(command));
                string userName = string.Empty;

                command = "SELECT FName FROM employee WHERE EmployeeNum = '" + DataConnectionBase.SOut.Long(employeeNum) + "'";
                string firstName = OpenDentBusiness.DataCore.GetScalar(command);
                command = "SELECT LName FROM employee WHERE EmployeeNum = '" + DataConnectionBase.SOut.Long(employeeNum) + "'";
                string lastName = OpenDentBusiness.DataCore.GetScalar(command);
                userName = DataConnectionBase.SOut.String(firstName) + " " + DataConnectionBase.SOut.String(lastName);

                // If both names are empty, the joined text is a single space, and the user's login
                // name is used instead.
                if (userName == " ") {
                    command = "SELECT UserName FROM userod WHERE UserNum = '" + DataConnectionBase.SOut.Long(LoggedInUserNum) + "'";
                    userName = OpenDentBusiness.DataCore.GetScalar(command);
                }
                return userName;
            }
        }
        
		//when the user mouse clicks the edit procedure button
        public static void LockNote(System.Object sender, OpenDentBusiness.Procedure procCur, OpenDental.FormProcEdit FormP) {
            // Enforces one editor per procedure. Another user's lock blocks editing by disposing
            // FormP. The current user's own lock can be released after two prompts. With no lock,
            // this workstation takes it.
            long nPatNum;
            long nProcNum = procCur.ProcNum;
            long thisUserLoggedIn = Security.CurUser.UserNum;
            long firstCurrentUser = GetFirstUser(nProcNum);
            Boolean isLocked = GetProcLock(nProcNum);
            string lockingWorkstation = GetLockingWorkstation(nProcNum);
            
            // A lock counts as another user's when the stored first user differs from the current
            // user; GetFirstUser falls back to the current user when its lookup fails.
            if (isLocked && firstCurrentUser != thisUserLoggedIn) {
                String firstUserLogin = GetFirstUserName(nProcNum);
                lockingWorkstation = GetLockingWorkstation(nProcNum);
                DialogResult result7 = MessageBox.Show(Lan.g(formOpenDentalA, "Unable to edit record while it is open on another workstation (" + DataConnectionBase.SOut.String(lockingWorkstation) + ", " + DataConnectionBase.SOut.String(firstUserLogin) + ")\r\n\r\nIf you think this message is in error, please ask the user who has locked this note to unlock it for you."), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2);
                FormP.Dispose();
            }
            else if (isLocked && firstCurrentUser == thisUserLoggedIn) {
                
                lockingWorkstation = GetLockingWorkstation(nProcNum);
                DialogResult result = MessageBox.Show(Lan.g(formOpenDentalA, "You already have this record open at another workstation (" + DataConnectionBase.SOut.String(lockingWorkstation) + ")"), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2);
                
                // Dismissing the first message with OK leads to the release prompt; only Yes
                // releases the lock, and any other answer disposes the edit form.
                if (result == DialogResult.OK) {
                    result = MessageBox.Show(Lan.g(formOpenDentalA, "Release Procedure Lock?\r\n\r\nThis should only be done if a procedure code is improperly\r\nlocked, eg., following a crash. Otherwise, your changes might be overwritten by another user who still has the note open at another workstation."), "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
                }
                
                if (result != DialogResult.Yes) {
                    FormP.Dispose();
                }
                else {
                    ReleaseProcLock(sender, procCur);
                }
            }
            else {
                // Keeps the procedure number, because nProcNum is then overwritten with the lookup
                // result; the INSERT below writes this saved value into ProcNum.
                nPatNum = nProcNum;
                try {
                    // This lookup has no patient filter, so a row left by an earlier lock on this
                    // procedure is reused instead of duplicated.
                    string command = "SELECT ProcNum FROM anesthproclock WHERE ProcNum = '" + DataConnectionBase.SOut.Long(nProcNum) + "'";
                    nProcNum = Convert.ToInt64(OpenDentBusiness.DataCore.GetScalar(command));
                }
                catch {
                    // If the lookup fails to convert, for example on an empty result, nProcNum
                    // becomes 0 and a new lock row is inserted.
                    nProcNum = 0;
                }
                
                if (nProcNum == 0) {
                    string command = "INSERT INTO anesthproclock(ProcNum,LoggedInUser,PatNum,PCName,IsLockedProc) VALUES ('" + DataConnectionBase.SOut.Long(nPatNum) + "','" + DataConnectionBase.SOut.Long(firstCurrentUser) + "','" + DataConnectionBase.SOut.Long(OpenDental.FormOpenDental.CurPatNum) + "','" + DataConnectionBase.SOut.String(thisPCName) + "','" + DataConnectionBase.SOut.Bool(true) + "')";
                    OpenDentBusiness.DataCore.GetScalar(command);
                }
                else {
                    // An existing row is taken over by this user, patient and workstation and
                    // marked locked again.
                    string command = "UPDATE anesthproclock SET LoggedInUser = " + firstCurrentUser.ToString() + ", PatNum = " + OpenDental.FormOpenDental.CurPatNum.ToString() + ", PCName = '" + DataConnectionBase.SOut.String(thisPCName) + "', IsLockedProc = true WHERE ProcNum = " + nProcNum.ToString();
                    OpenDentBusiness.DataCore.NonQ(command);
                }
            }
        }
		
		/// <summary>
		/// Thin wrapper: the workstation name stored for the procedure is read by AnesthPrefs.
		/// </summary>
		public static string GetPCName(long thisProc) {
            return AnesthPrefs.GetPCName(thisProc);
		}
        
		
		//is called to verify if the procedure is locked (yes or no)
        public static bool GetProcLock(long thisProc) {
            // Any query or conversion failure counts as unlocked. Only rows for the host's current
            // patient are seen, so a row whose PatNum was cleared to 0 also counts as unlocked.
            string command = string.Empty;
            long IsLockedProc = 0;
            try {
                command = "SELECT IsLockedProc FROM anesthproclock WHERE ProcNum = " + thisProc.ToString() + " AND PatNum = " + OpenDental.FormOpenDental.CurPatNum.ToString();
                IsLockedProc = Convert.ToInt64(OpenDentBusiness.DataCore.GetScalar(command));
            }
            catch {
                IsLockedProc = 0;
            }
			
            Boolean isLocked = Convert.ToBoolean(IsLockedProc);
            return isLocked;
        }
        
		//if the procedure is locked,this method is used to get the computername that has the procedure lock
        public static string GetLockingWorkstation(long thisProc) {
            // Returns the name of the computer holding an active lock for this procedure and
            // patient, or an empty string when there is none or the query fails.
            string command = string.Empty;
            string LockingPCName = string.Empty;
			
            try {
                command = "SELECT PCName FROM anesthproclock WHERE ProcNum = " + thisProc.ToString() + " AND PatNum = " + OpenDental.FormOpenDental.CurPatNum.ToString() + " AND IsLockedProc = true";
                LockingPCName = OpenDentBusiness.DataCore.GetScalar(command);
            }
            catch {
            }
			
            return LockingPCName;
        }
        
		//remove the lock
        public static void ReleaseProcLock(System.Object sender, OpenDentBusiness.Procedure procCur) {
            // keepProcLocked skips the release once; otherwise only the current user's row for
            // this procedure is cleared. Setting PatNum to 0 also hides it from GetProcLock.
            if (!keepProcLocked) {
                long nProcNum = procCur.ProcNum;
                string command = "UPDATE anesthproclock SET PatNum = 0, IsLockedProc = 0 WHERE LoggedInUser ='" + DataConnectionBase.SOut.Long(Security.CurUser.UserNum) + "' AND ProcNum = '" + DataConnectionBase.SOut.Long(nProcNum) + "'";
                OpenDentBusiness.DataCore.NonQ(command);
            }
			
            // The shared chart control is initialized and its screen and progress notes are
            // refreshed after the release.
            contrChart.CreateControl();
            contrChart.InitializeOnStartup();
			
            contrChart.RefreshModuleScreen(false);
            contrChart.FillProgNotes(false, true, false, false);
			
            keepProcLocked = false;
            // For treatment-planned procedures, the Missing tooth initial for that patient and
            // tooth is deleted; errors are ignored.
            if (procCur.ProcStatus == OpenDentBusiness.ProcStat.TP) {
                try {
                    string command = "DELETE FROM toothinitial WHERE PatNum = '" + DataConnectionBase.SOut.Long(procCur.PatNum) + "' AND ToothNum = '" + DataConnectionBase.SOut.String(procCur.ToothNum) + "' AND InitialType = @p0";
                    OpenDentBusiness.DataCore.NonQ(command, (int)OpenDentBusiness.ToothInitialType.Missing);
                }
                catch {
                }
            }
        }

		//remove the lock when the procedure edit window was cancelled
        public static void ReleaseProcLock(System.Object sender, OpenDentBusiness.Procedure procCur, OpenDental.FormProcEdit formP, OpenDental.ContrChart contrChart) {
            // Overload for a closed edit window: the lock is released only when the window was
            // cancelled and keepProcLocked is false.
            if (formP.DialogResult == DialogResult.Cancel && keepProcLocked == false) {
                long nProcNum = procCur.ProcNum;
                string command = "UPDATE anesthproclock SET PatNum = 0, IsLockedProc = 0 WHERE LoggedInUser ='" + DataConnectionBase.SOut.Long(Security.CurUser.UserNum) + "' AND ProcNum = '" + DataConnectionBase.SOut.Long(nProcNum) + "'";
                OpenDentBusiness.DataCore.NonQ(command);
            }
			
            try {
                // Refreshes every control named "ContrChart" on formOpenDentalSender. Any error,
                // including a null form, is swallowed, so the flag reset below still runs.
                foreach (Control control in formOpenDentalSender.Controls) {
                    if (control.Name == "ContrChart") {
                        ContrChart = (OpenDental.ContrChart)control;
                        ContrChart.RefreshModuleScreen(false);
                    }
                }
            }
            catch {
            }
            keepProcLocked = false;
        }
        
        
		/// <summary>
		/// Deletes the Missing tooth initial for the procedure's patient and tooth, so the chart
		/// stops drawing that tooth as missing. Failures are ignored.
		/// </summary>
		public static void RevertMissingToothGraphic(System.Object sender, OpenDentBusiness.Procedure procCur) {
            try {
                string command = "DELETE FROM toothinitial WHERE PatNum = '" + DataConnectionBase.SOut.Long(procCur.PatNum) + "' AND ToothNum = '" + DataConnectionBase.SOut.String(procCur.ToothNum) + "' AND InitialType = @p0";
                OpenDentBusiness.DataCore.GetScalar(command, (int)OpenDentBusiness.ToothInitialType.Missing);
            }
            catch { 
            }
        }
        
		
		//if the toothnum is lower, then save the note in the lower delimeter else save it in the upper delimeter
		public static void UpperLowerNoteFix(OpenDentBusiness.Procedures sender, OpenDentBusiness.Procedure procCur, OpenDentBusiness.Procedure procOld) {
            //save the original note
            //when the procedure is entered or modified
            if ((procOld.Note == string.Empty) || procOld.Note == null) {
                // With no old note, the provider's default note for the code is loaded and split
                // on "\n+-+\n". For "A\n+-+\nB" the parts are "A" and "B"; without the delimiter,
                // both parts keep the whole note.
                procCur.Note = OpenDentBusiness.ProcCodeNotes.GetNote(procCur.ProvNum, procCur.CodeNum, default(OpenDentBusiness.ProcStat), false);
                beforeDelim = procCur.Note;
                afterDelim = procCur.Note;
                string[] delimiters = { "\n+-+\n" };
                string[] words = beforeDelim.Split(delimiters, StringSplitOptions.None);
                beforeDelim = words[0];
                try {
                    afterDelim = words[1];
                }
                catch {

                }
                //check to see if the string is blank, if yes then don't continue the overwrite the note
                if (procCur.ToothNum == string.Empty)
                    return;
            }
            else {
                beforeDelim = procOld.Note;
                afterDelim = procOld.Note;
            }

            // Picks the note part from the tooth number: values matching the first letter class
            // take the part before the delimiter, and values matching the second class take the
            // part after.
            string scA = beforeDelim;
            string scB = afterDelim;
            Regex pattern = new Regex ("^[a-jA-JASBSCSDSESFSGSHSISJS]*$");
            Regex pattern1 = new Regex ("^[k-tK-TKSLSMSNSOSPSQSRSSSTS]*$");

            if (procCur.ToothNum != string.Empty) {
                if (pattern.IsMatch(procCur.ToothNum)) {
                    if (procCur.Note != procOld.Note)
                        procCur.Note = scA;
                }
                else if (pattern1.IsMatch(procCur.ToothNum)) {
                    if (procCur.Note != procOld.Note)
                        procCur.Note = scB;
                }
                else {
                    // Numeric teeth 1–16 and 51–66 take the first part; any other number of 17 or
                    // more takes the second. For example, "3" and "60" take the first part, while
                    // "30" and "70" take the second.
                    if (Convert.ToInt64(procCur.ToothNum) <= 16 || (Convert.ToInt64(procCur.ToothNum) >= 51 && Convert.ToInt64(procCur.ToothNum) <= 66)) {
                        procCur.Note = scA;
                    }
                    else if (Convert.ToInt64(procCur.ToothNum) >= 17 || (Convert.ToInt64(procCur.ToothNum) >= 67 && Convert.ToInt64(procCur.ToothNum) <= 82)) {
                        procCur.Note = scB;
                    }
                }
            }
            else {
                // With no tooth number, a non-empty current note is replaced by the old note.
                if (procCur.Note != string.Empty)
                    procCur.Note = procOld.Note;
            }
        }

        /// <summary>
        /// Print-header hook: it appends the chart number to the first header line, so "Name"
        /// becomes "Name  Patient ID#:123". It then draws AspenLogo.jpg from the program folder at
        /// (80, 20). The array is changed in place and returned.
        /// </summary>
        public static string[] EditPageHeader(OpenDentBusiness.Patient PatCur, System.Drawing.Printing.PrintPageEventArgs e, System.Drawing.Graphics g, string[] text) {
			
            string strChartN0 = "  Patient ID#:" + PatCur.ChartNumber;
            
            if (PatCur.ChartNumber == string.Empty)
                text[0] = text[0];
            else
                text[0] = text[0] + strChartN0;
			try { 
                // A missing or unreadable logo file is ignored, so the header prints without it.
                string loadLogoPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), "AspenLogo.jpg");
                System.Drawing.Image Mybitmap1 = System.Drawing.Image.FromFile(loadLogoPath);
				System.Drawing.Point MyPoint = new System.Drawing.Point(80, 20);
				g.DrawImage(Mybitmap1, MyPoint);
			}
			catch {
			}
			
			return text;
		}
		
        public static void UpperLowerNoteFixFromMenu(System.Object sender, 
			OpenDentBusiness.Procedure procCur, OpenDentBusiness.Procedure procOld, OpenDental.ODtextBox textNotes) {
            // Menu-driven variant of UpperLowerNoteFix. It also reloads the default note when the
            // current note is empty, saves the procedure itself and shows the resulting note in
            // textNotes.
            Procedure newProc = procOld;
            if ((procOld.Note == string.Empty || procCur.Note == string.Empty) || procOld.Note == null) {
                procCur.Note = OpenDentBusiness.ProcCodeNotes.GetNote(procCur.ProvNum, procCur.CodeNum, default(OpenDentBusiness.ProcStat), false);
                beforeDelim = procCur.Note;
                afterDelim = procCur.Note;
                string[] delimiters = { "\n+-+\n" };
                string[] words = beforeDelim.Split(delimiters, StringSplitOptions.None);
                beforeDelim = words[0];
                try {
                    afterDelim = words[1];
                }
                catch {
                }
                // With no tooth number, the reloaded default note is saved and shown at once,
                // without choosing a part.
                if (procCur.ToothNum == string.Empty) {
                    Procedures.Update(procCur, procOld);
                    textNotes.Text = procCur.Note;
                    return;
                }
            }
            else
                if (procOld.Note == null) {
                    beforeDelim = procCur.Note;
                    afterDelim = procCur.Note;
                }
            else {
                // An existing old note is used whole as both parts, so the tooth rules below then
                // compare against it.
                beforeDelim = procOld.Note;
                afterDelim = procOld.Note;
            }

            string scA = beforeDelim;
            string scB = afterDelim;
            // The same tooth rules as UpperLowerNoteFix; after a part is chosen, procOld.Note is
            // cleared whenever the new note is not empty.
            Regex pattern = new Regex ("^[a-jA-JASBSCSDSESFSGSHSISJS]*$");
            Regex pattern1 = new Regex ("^[k-tK-TKSLSMSNSOSPSQSRSSSTS]*$");
            if (procCur.ToothNum != "") {
                if (pattern.IsMatch(procCur.ToothNum)) {
                    if (procCur.Note != procOld.Note)
                        procCur.Note = scA;
                    if (procCur.Note != "") {
                        procOld.Note = string.Empty;
                    }
                }
                else if (pattern1.IsMatch(procCur.ToothNum)) {
                    if (procCur.Note != procOld.Note)
                        procCur.Note = scB;
                    if (procCur.Note != "") {
                        procOld.Note = string.Empty;
                    }
                }
                else {
                    if (Convert.ToInt64(procCur.ToothNum) <= 16 || (Convert.ToInt64(procCur.ToothNum) >= 51 && Convert.ToInt64(procCur.ToothNum) <= 66)) {
                        if (procCur.Note != procOld.Note)
                            procCur.Note = scA;
                        if (procCur.Note != "") {
                            procOld.Note = string.Empty;
                        }
                    }
                    else if (Convert.ToInt64(procCur.ToothNum) >= 17 || (Convert.ToInt64(procCur.ToothNum) >= 67 && Convert.ToInt64(procCur.ToothNum) <= 82)) {
                        if (procCur.Note != procOld.Note)
                            procCur.Note = scB;
                        if (procCur.Note != "") {
                            procOld.Note = string.Empty;
                        }
                    }
                }
            }
            else {
                // With no tooth number, a non-empty current note is replaced by the old note
                // before saving.
                if (procCur.Note != "") {
                    procCur.Note = procOld.Note;
                }
            }
            // Saves the change, passing both the new and the old procedure, and mirrors the saved
            // note into the edit window's text box.
            Procedures.Update(procCur, procOld);
            textNotes.Text = procCur.Note;
        }
		#endregion
		#region EASy Menu items
        /// <summary>
        /// Opens the anesthesia locations editor modally, then shuts down that form's styler.
        /// </summary>
        public void menuItemAnesthLocations_Click(object sender, System.EventArgs e) {
            Cursor.Current = Cursors.Default;

            FormAnesthLocations formAnesthLocations = new FormAnesthLocations();
            formAnesthLocations.ShowDialog();
            formAnesthLocations.visualStyler1.Shutdown();
        }

        /// <summary>
        /// Resets userCur to a new, empty user, then opens the provider locations editor modally.
        /// </summary>
        public void menuItemAnesthProvLocations_Click(object sender, System.EventArgs e) {
            Cursor.Current = Cursors.Default;
            userCur = new Userod();
            FormAnesthProvLocations FormAnesthProvLocations2 = new FormAnesthProvLocations();
            FormAnesthProvLocations2.ShowDialog();
        }

        /// <summary>
        /// Opens the medication suppliers editor modally.
        /// </summary>
        public void menuItemAnesthSuppl_Click(System.Object sender, System.EventArgs e) {
            Cursor.Current = Cursors.Default;

            FormAnesthMedSuppliers FormAnesthMedSuppliers2 = new FormAnesthMedSuppliers();
            FormAnesthMedSuppliers2.ShowDialog();
        }

        /// <summary>
        /// Opens the anesthetic medication inventory modally.
        /// </summary>
        public void menuItemAnesthMedsInventory_Click(object sender, System.EventArgs e) {
            Cursor.Current = Cursors.Default;

            FormAnesthMedsInventory FormAnesthMedsInventory2 = new FormAnesthMedsInventory();
            FormAnesthMedsInventory2.ShowDialog();
        }

        public void menuItemAnesthPrintGroupedRxs_Click(object sender, System.EventArgs e)
        {
            // Users without the RxCreate permission get nothing here; the permission check runs
            // before any patient lookup.
            if (!Security.IsAuthorized(Permissions.RxCreate))
            {
                return;
            }
            PatCur = Patients.GetPat(OpenDental.FormOpenDental.CurPatNum);
            Cursor.Current = Cursors.Default;

            // A null patient, meaning no current patient, ends with a prompt instead of opening
            // the dialog.
            if (PatCur == null)
            {
                DialogResult result = MessageBox.Show("Please select a patient", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return;
            }
            FormAnesthPrintGroupRx FormAnesthPrintGroupRx2 = new FormAnesthPrintGroupRx(this, null, null, PatCur, null);

            FormAnesthPrintGroupRx2.ShowDialog();

            // Only an OK result reloads the chart module and writes the security log entry; a
            // cancelled dialog leaves both untouched.
            if (FormAnesthPrintGroupRx2.DialogResult != DialogResult.OK)
            {
                return;
            }
            try
            {
                // Reloads the chart module for the patient on each host control named
                // "ContrChart"; lookup errors are swallowed.
                foreach (Control control in formOpenDentalSender.Controls)
                {
                    if (control.Name == "ContrChart")
                    {
                        OpenDental.ContrChart AnesthContrChart = (OpenDental.ContrChart)control;
                        AnesthContrChart.ModuleSelected(PatCur.PatNum, false);
                    }
                }
            }
            catch
            {
            }
            SecurityLogs.MakeLogEntry(Permissions.RxCreate, PatCur.PatNum, "Created prescription.");
        }

		#endregion


		#region File menu items


        /// <summary>
        /// Intentionally empty: the updater is given this menu item in InitializeComponent and
        /// handles the item itself.
        /// </summary>
        public void menuItemCheckForUpdates_Click(object sender, System.EventArgs e) {
        }

        public void menuItemPreferences_Click(object sender, System.EventArgs e) {
            PatCur = Patients.GetPat(OpenDental.FormOpenDental.CurPatNum);
            
            // The dialog is opened with the current patient, and after it closes SaveData copies
            // its values into a new AnesthPreference.
            FormAnesthPrefs af = new FormAnesthPrefs(PatCur);   //puts patient information on the Gui at window pop up
			
            af.ShowDialog();
            anesthPref = new AnesthPreference();
            af.SaveData(anesthPref);  //retrieve information out of the window
            // Re-applies the backup menu preference to the host; Owner was set to the host form in
            // Load_end.
            ToggleBackupMenuItem((OpenDental.FormOpenDental)Owner);
        }

        public void menuItemSkins_Click(System.Object sender, System.EventArgs e)
        {
            string strSkin = string.Empty;
            // On OK the styler is shut down, loaded with the chosen skin and applied to this form.
            if (visualStyler1.ShowStyleBrowserDialog("Select a skin", null, out strSkin) == DialogResult.OK)
            {
                string selectedStyle = strSkin;
                visualStyler1.Shutdown();
                visualStyler1.LoadVisualStyle(selectedStyle);
                VisualStyler.ApplySkin(this);
            }
            // The local selectedStyle shadows the static field. The save depends only on the
            // static value set in Load_end, so it also runs after a cancelled dialog, with
            // whatever strSkin holds.
            if (FormOpenDentalA.selectedStyle != null)
            {
                saveSkin(strSkin);
            }
            thisPCName = System.Environment.MachineName.ToString();
        }

        /// <summary>
        /// Stores the skin under the user captured in Load_end, not under a user passed in.
        /// </summary>
        public void saveSkin(string selectedStyle)
        {
            AnesthPrefs.SaveSkin(selectedStyle, loggedInUser);
        }

        /// <summary>
		/// only for EASy activation key, not for the OD key
		/// </summary>
        public void menuItemLicensing_Click(object sender, System.EventArgs e)
        {
            // Toggles this computer's activation. Deactivation errors are ignored. Activation
            // tries an in-process Activate, then starts turboActivate.exe from the program folder
            // and waits for it to exit. The menu text and isActivated flip at once, before the
            // result is known.
            Cursor.Current = Cursors.Default;
            if (isActivated)
            {
                try
                {
                    turboActivate.Deactivate();
                }
                catch { }
                
                menuItemLicensing.Text = "Reactivate license for this computer...";
                isActivated = false;
            }
            else
            {
                try
                {
                turboActivate.Activate();
                }
                catch { }
                Process p = new Process();
                p.StartInfo.FileName = Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), "turboActivate.exe");
                p.EnableRaisingEvents = true;
                p.Exited += new EventHandler(p_Exited);

                //Start the program
                p.Start();
                menuItemLicensing.Text = "Deactivate license for this computer...";
                isActivated = true;
            }
            
        }

        /// <summary>
        /// Exited is raised off the UI thread, so after unsubscribing it confirms activation and
        /// uses Invoke to update the menu on the UI thread. CreateControl makes sure the hidden
        /// form has a handle that Invoke can use.
        /// </summary>
        public void p_Exited(object sender, EventArgs e)
        {
            ((Process)sender).Exited -= new EventHandler(p_Exited);

            if (turboActivate.IsActivated())
            {
                CreateControl();
                Invoke(new TAIsActivatedDelegate(TAIsActivated));
            }
        }

        public delegate void TAIsActivatedDelegate();

        /// <summary>
        /// Runs on the UI thread through Invoke after a confirmed activation, and sets the menu
        /// text and flag to the activated state.
        /// </summary>
        public void TAIsActivated()
        {
            ShowActivateMessage(false);

            menuItemLicensing.Text = "Deactivate license for this computer...";
            isActivated = true;
        }
		public void ShowActivateMessage(bool show)
		{
		}

        /// <summary>
        /// Opens the About dialog modally.
        /// </summary>
        public void menuItemAbout_Click(object sender, System.EventArgs e) {
            Cursor.Current = Cursors.Default;


            FormAbout af = new FormAbout();

            af.ShowDialog();

        }

        /// <summary>
        /// Opens the support information dialog modally.
        /// </summary>
        public void menuItemSupportInfo_Click(object sender, System.EventArgs e) {
            Cursor.Current = Cursors.Default;

            FormSupportInfo af = new FormSupportInfo();

            af.ShowDialog();

        }
		#endregion
		
		#region ToolBar, TaskBar, Shortcuts, and Events Handlers

        /// <summary>
        /// Refreshes the IV record count in the submenu text when the top-level Anesthesia item is
        /// clicked.
        /// </summary>
        public void menuItemAnesthesia_Click(object sender, System.EventArgs e) {
            Cursor.Current = Cursors.Default;

            RefreshMenuItems(sender, OpenDental.FormOpenDental.CurPatNum);
        }
		
		/// <summary>
		/// Shows the backup window.
		/// </summary>
        public void menuItemBackUp_Click(object sender, System.EventArgs e)
        {
            // Opens the host's backup window modally.
            Cursor.Current = Cursors.Default;

            OpenDental.FormBackup FormB = new OpenDental.FormBackup();
            FormB.ShowDialog();
        }
		#endregion

        
        /// <summary>
        /// After a successful update, the updater's change log text is stored through
        /// AnestheticRecords.SetChangeLogInfo.
        /// </summary>
        public void automaticUpdater1_UpdateSuccessful(object sender, wyDay.Controls.SuccessArgs e)
        {
            SaveChanges(this.automaticUpdater1.Changes);
        }
		
		/// <summary>
		/// Thin wrapper that reads the skin saved for the given user.
		/// </summary>
		public string GetLoggedInUserSkin(long loggedInUser) {
			return AnesthPrefs.GetLoggedInUserSkin(loggedInUser);
		}
		
		public static string loadSkin(long currentUser) {
            // Web clients forward the call to the server through Meth.GetString; other clients
            // read the saved style directly.
            if (RemotingClient.RemotingRole == RemotingRole.ClientWeb)
            {
                return Meth.GetString(MethodBase.GetCurrentMethod(), currentUser);
            }
            else return AnesthPrefs.GetSelectedStyle(currentUser);
        }

        /// <summary>
        /// Installs an available update right away instead of waiting for the user.
        /// </summary>
        public void automaticUpdater1_UpdateAvailable(object sender, wyDay.Controls.SuccessArgs e)
        {
            // Install the update as soon as Check for update is done (tells the user they should restart, if it needs)
            this.automaticUpdater1.InstallNow();
        }
        
        /// <summary>
        /// Stores the updater's change log text.
        /// </summary>
        public void SaveChanges(string changeLog) {
            AnestheticRecords.SetChangeLogInfo(changeLog);
        }

        public void LoadSettings()
        {
        }

        /// <summary>
        /// Called when closing was aborted so an update could run; LoadSettings is where settings
        /// would be restored.
        /// </summary>
        public void automaticUpdater1_ClosingAborted(object sender, System.EventArgs e) {
            // The user aborted the close operation in order to let the software update, this is the time to reload the settings the user had before the update
            LoadSettings();
        }

        /// <summary>
        /// Reloads the second shared chart control for the host's current patient.
        /// </summary>
        public void am_Idle(object sender, System.EventArgs e) {
            contrChart2.ModuleSelected(OpenDental.FormOpenDental.CurPatNum);
        }

        public void FormOpenDentalA_Load(object sender, EventArgs e){
        }

        /// <summary>
        /// Finds the host's top-level item whose text is "&amp;Tools". When the preference is on,
        /// it adds "Backup..." once and counts it. When the preference is off, it asks
        /// RemoveMenuItem to remove the item. For example, a Tools menu of 11 items becomes 12,
        /// with runOnce set.
        /// </summary>
        public static void ToggleBackupMenuItem(OpenDental.FormOpenDental sender) {
            totalSubMenuItems = 0;
            foreach (MenuItem subMenuItem in sender.Menu.MenuItems) {
                if (subMenuItem.Text == "&Tools") {
                    totalSubMenuItems = subMenuItem.MenuItems.Count;
                    // This subscribes the backup handler on the instance's own BackUp item again
                    // on every call.
                    formOpenDentalA.menuItemBackUp.Click += new System.EventHandler(formOpenDentalA.menuItemBackUp_Click);

                    if ((AnesthPrefs.GetAddBackupMenuItem()) && (runOnce == false)) {
                        subMenuItem.MenuItems.Add(new MenuItem("Backup...", new System.EventHandler(formOpenDentalA.menuItemBackUp_Click)));
                        runOnce = true;
                        totalSubMenuItems += 1;
                    }
                    
                    // With the preference off, removal is attempted; during start-up
                    // RemoveMenuItem only resets runOnce.
                    if ((AnesthPrefs.GetAddBackupMenuItem() == false) && (subMenuItem.Text == "&Tools")) {
                        RemoveMenuItem(subMenuItem);
                    }
                }
            }
            // Start-up ends here, so later calls from the Preferences handler can remove the added
            // item.
            isStartingUp = false;
            addedMenuRemoved = false;
            ((OpenDental.FormOpenDental)sender).Refresh();
        }
        
        /// <summary>
        /// Removes the last Tools item only after start-up, when the preference is off and the item
        /// was added. The loop runs once: with a count of 12 it removes the item at index 11, then
        /// the decremented test value ends the loop.
        /// </summary>
        public static void RemoveMenuItem(MenuItem subMenuItem) {
            int testTotalSubMenuItems = totalSubMenuItems;
            if (isStartingUp == false) {
                if (AnesthPrefs.GetAddBackupMenuItem() == false && runOnce) {
                    while (testTotalSubMenuItems == totalSubMenuItems) {
                        try {
                            subMenuItem.MenuItems.RemoveAt(totalSubMenuItems - 1);

                        }
                        catch {

                        }
                        
                        testTotalSubMenuItems -= 1;
                    }
                }
            }
            // runOnce is cleared every time, so the next toggle with the preference on adds the
            // backup item again.
            runOnce = false;
        }
    }
}
