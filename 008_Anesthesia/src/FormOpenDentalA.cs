/*
 * Hooks an anesthesia add-in into the Open Dental main window. Load_end is the entry point: it
 * builds a hidden helper form, moves that form's automatic-updater control onto the host window,
 * and compares the stored version number with the running assembly. It then adds an "Anesthesia"
 * menu to the host menu strip and checks TurboActivate license, trial and expiry state. Static
 * fields carry state between the menu handlers and the static hooks the host calls, so Load_end
 * must run before any member that reads formOpenDentalA, ControlChart or PatCur. Procedure editing
 * is guarded by rows in the anesthproclock table, which LockNote writes and ReleaseProcLock
 * clears. The note helpers split a template note into upper- and lower-arch halves by tooth
 * number.
 */
using System;
using OpenDentBusiness;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using OpenDental;
using OpenDental.UI;
using wyDay.Controls;
using wyDay.TurboActivate;
using CodeBase;
using DataConnectionBase;
using Graphics = System.Drawing.Graphics;
using System.Web;
using Application = System.Windows.Forms.Application;
using MessageBox = System.Windows.Forms.MessageBox;
using File = System.IO.File;
using Point = System.Drawing.Point;

namespace Anesthesia {
	/// <summary>
	/// Helper form with opacity 0 and no control box, so it is never visibly drawn. It exists to
	/// own the updater control and to be the target of the menu-item click handlers.
	/// </summary>
	public class FormOpenDentalA:FormODBase {

    #region License properties and init
    
    /// <summary>
    /// Single static TurboActivate instance created at type initialization. Every activation,
    /// genuineness, trial and feature-value call in this class goes through it.
    /// </summary>
    public static readonly TurboActivate turboActivate = new TurboActivate("YOUR_TURBOACTIVATE_VERSION_GUID", null);
    /// <summary>
    /// Passed to IsGenuine in Load_end as the online re-check interval and the grace period. These
    /// are separate from the updater's own DaysBetweenChecks of 7.
    /// </summary>
    private const uint DaysBetweenChecks = 30, GracePeriodLength = 14;
    
    /// <summary>
    /// Set from IsActivated in Load_end and flipped by menuItemLicensing_Click and TAIsActivated.
    /// ShowTrial uses it to choose the licensing menu text.
    /// </summary>
    public static bool isActivated;
    public int useTrial = 0;
    public bool needsReactivate = false;
    
    /// <summary>
    /// True when IsGenuine returned Genuine, GenuineFeaturesChanged or InternetError, so a machine
    /// that cannot reach the server still counts as genuine.
    /// </summary>
    public static bool isGenuine;
    /// <summary>
    /// Read again on each Anesthetic Record click from AnesthPCPrefs for this PC. When false, the
    /// About splash is shown for three seconds first.
    /// </summary>
    public static bool isHidden;

    /// <summary>
    /// Parsed from the "license_expires" feature. If that parse fails, the field keeps
    /// DateTime.MinValue, which makes the license count as expired and the days-left value hugely
    /// negative, so the reminder dialog appears.
    /// </summary>
    public static DateTime licenseExpiresDate;
    public static bool licenseExpired;
    private static IsGenuineResult gracePeriod;
    
    /// <summary>
    /// The same flags are passed to UseTrial and TrialDaysRemaining so both calls refer to one
    /// trial.
    /// </summary>
    private readonly TA_Flags trialFlags = TA_Flags.TA_SYSTEM | TA_Flags.TA_VERIFIED_TRIAL;
    #endregion
      
		/// <summary>
		/// Singleton created in Load_end. CheckEveryNDays, RefreshMenuItems,
		/// menuItemCheckForUpdates_Click and the Lan.g calls in LockNote all dereference it, so
		/// they depend on Load_end having run.
		/// </summary>
		private static FormOpenDentalA formOpenDentalA;
		
		public static ContrChartA ContrChartA;
		public static ControlChart ContrChart;
		/// <summary>
		/// The grouped-Rx handler and the four-argument ReleaseProcLock search this form's Controls
		/// for one named "ControlChart", and both swallow any exception from that search.
		/// </summary>
		public static FormOpenDental formOpenDentalSender;

    /// <summary>
    /// Static menu items are created and wired to the constructing instance in InitializeComponent,
    /// then attached under menuItemAnesthesia in Load_end. Each new instance overwrites them.
    /// </summary>
    public static OpenDental.UI.MenuItemOD menuItemVSMDashboard, menuItemSeparator1, menuItemAnesthLocations, menuItemAnesthProvLocations, menuItemAnesthSuppl, 
			menuItemAnesthMedsInventory, menuItemAnesthPrintGroupedRxs, menuItemSeparator2, menuItemSeparator3, menuItemSeparator4, menuItemLicensing, 
			menuItemCheckForUpdates, menuItemPreferences, menuItemBackupA, menuItemAbout, menuItemEKG;
    
		/// <summary>
		/// Captured in InitializeComponent from the menu item as first created.
		/// </summary>
		public static Size menuItemAnesthesiaOrigSize = new Size();
		public static OpenDental.UI.MenuItemOD menuItemAnesthesia = new OpenDental.UI.MenuItemOD();
    public static OpenDental.UI.MenuItemOD menuItemAnestheticRecord = new OpenDental.UI.MenuItemOD();
    
		private System.ComponentModel.IContainer components = new System.ComponentModel.Container();


    public static Patient PatCur;   
		public static long CurPatNum;
		public static long patNum;

		public FormOpenDentalA() {	
      InitializeComponent();			
			InitializeLayoutManager();
      Owner=this.Owner;
		}

    public bool disposing;   

    /// <summary>
    /// Used as the PCName value written to anesthproclock and as the key for the per-PC
    /// AnesthPCPrefs lookup.
    /// </summary>
    public static string thisPCName = Environment.MachineName;
    public static AppDomain domainAnesthesia;
    public static string beforeDelim;
    public static string afterDelim;
    /// <summary>
    /// When true, ReleaseProcLock leaves the lock row in place. Both ReleaseProcLock overloads
    /// reset it to false, so it holds for one release only.
    /// </summary>
    public static bool keepProcLocked;
    /// <summary>
    /// Created fresh in Load_end. The two-argument ReleaseProcLock initializes and refreshes this
    /// instance rather than the chart shown in the host window.
    /// </summary>
    public static ControlChart ControlChart;
    /// <summary>
    /// Used by am_Idle to reselect the chart module for the current patient.
    /// </summary>
    public static ControlChart ControlChart2;
    public static FormOpenDental formOD;
    public static ActivityMonitor.ActivityMonitor _am;
    public static bool isResumed;
    public static double warnMins;
    public AutomaticUpdater automaticUpdater1;
    public static double logOffMins;
    public Userod userCur;
    public static long loggedInUser;
    public AutomaticUpdaterBackend auBackend;
    public static FormEKG formEKG;

		/// <summary>
		/// Releases the component container before the base form disposes, but only on an explicit
		/// Dispose call.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			if( disposing ) {
				if ( components != null ) {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Creates the static menu items and wires their Click events to this instance. menuItemEKG
		/// gets text but no handler. The separators added here go to the menuItemAnesthesia object
		/// that Load_end later replaces with a new item. The updater is created with a 7-day check
		/// interval and a default location, which Load_end then rescales and moves.
		/// </summary>
		private void InitializeComponent() {
    	this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormOpenDentalA));
      menuItemAnesthesia = new OpenDental.UI.MenuItemOD();
      menuItemAnestheticRecord = new OpenDental.UI.MenuItemOD();
      menuItemVSMDashboard = new OpenDental.UI.MenuItemOD();
      menuItemAnesthLocations = new OpenDental.UI.MenuItemOD();
      menuItemAnesthProvLocations = new OpenDental.UI.MenuItemOD();
      menuItemAnesthSuppl = new OpenDental.UI.MenuItemOD();
      menuItemAnesthMedsInventory = new OpenDental.UI.MenuItemOD();
      menuItemAnesthPrintGroupedRxs = new OpenDental.UI.MenuItemOD();
      menuItemLicensing = new OpenDental.UI.MenuItemOD();
      menuItemCheckForUpdates = new OpenDental.UI.MenuItemOD();
      menuItemPreferences = new OpenDental.UI.MenuItemOD();
      menuItemBackupA = new OpenDental.UI.MenuItemOD();
      menuItemAbout = new OpenDental.UI.MenuItemOD();
      menuItemEKG = new OpenDental.UI.MenuItemOD();
      this.automaticUpdater1 = new wyDay.Controls.AutomaticUpdater();
      ((System.ComponentModel.ISupportInitialize)(this.automaticUpdater1)).BeginInit();
      this.SuspendLayout();
      // 
      // menuItemAnesthesia
      // 
      menuItemAnesthesia.Text = "Anesthesia";
      menuItemAnesthesia.Click += new System.EventHandler(this.menuItemAnesthesia_Click);
      menuItemAnesthesiaOrigSize = menuItemAnesthesia.Size;
      // 
      // menuItemAnestheticRecord
      // 
      menuItemAnestheticRecord.Text = "Anesthetic Record";
      menuItemAnestheticRecord.Click += new System.EventHandler(this.menuItemAnestheticRecord_Click);
      // 
      // menuItemVSMDashboard
      // 
      menuItemVSMDashboard.Text = "VSM Dashboard...";
      menuItemVSMDashboard.Click += new System.EventHandler(this.menuItemVSMDashboard_Click);
      // 
      // menuItemSeparator1
      // 
      menuItemAnesthesia.AddSeparator();
      // 
      // menuItemAnesthLocations
      // 
      menuItemAnesthLocations.Text = "Add/Edit Locations...";
      menuItemAnesthLocations.Click += new System.EventHandler(this.menuItemAnesthLocations_Click);
      // 
      // menuItemAnesthProvLocations
      // 
      menuItemAnesthProvLocations.Text = "Add/Edit Provider Locations...";
      menuItemAnesthProvLocations.Click += new System.EventHandler(this.menuItemAnesthProvLocations_Click);
      // 
      // menuItemAnesthSuppl
      // 
      menuItemAnesthSuppl.Text = "Add/Edit Suppliers...";
      menuItemAnesthSuppl.Click += new System.EventHandler(this.menuItemAnesthSuppl_Click);
      // 
      // menuItemAnesthMedsInventory
      // 
      menuItemAnesthMedsInventory.Text = "Anesthetic Medication Inventory";
      menuItemAnesthMedsInventory.Click += new System.EventHandler(this.menuItemAnesthMedsInventory_Click);
      // 
      // menuItemAnesthPrintGroupedRxs
      // 
      menuItemAnesthPrintGroupedRxs.Text = "Print Grouped Rxs...";
      menuItemAnesthPrintGroupedRxs.Click += new System.EventHandler(this.menuItemAnesthPrintGroupedRxs_Click);
      // 
      // menuItemSeparator4
      // 
      menuItemAnesthesia.AddSeparator();
      // 
      // menuItemLicensing
      // 
      menuItemLicensing.Text = "Licensing";
      menuItemLicensing.Click += new System.EventHandler(this.menuItemLicensing_Click);
      // 
      // menuItemCheckForUpdates
      // 
      menuItemCheckForUpdates.Text = "Check for updates...";
      menuItemCheckForUpdates.Click += new System.EventHandler(this.menuItemCheckForUpdates_Click);
      // 
      // menuItemPreferences
      // 
      menuItemPreferences.Text = "Preferences...";
      menuItemPreferences.Click += new System.EventHandler(this.menuItemPreferences_Click);
      // 
      // menuItemSeparator2
      // 
      menuItemAnesthesia.AddSeparator();
      // 
      // menuItemBackupA
      // 
      menuItemBackupA.Text = "Backup Open Dental...";
      menuItemBackupA.Click += new System.EventHandler(this.menuItemBackupA_Click);
      // 
      // menuItemSeparator3
      // 
      menuItemAnesthesia.AddSeparator();
      // 
      // menuItemAbout
      // 
      menuItemAbout.Text = "About...";
      menuItemAbout.Click += new System.EventHandler(this.menuItemAbout_Click);
      // 
      // menuItemEKG
      // 
      menuItemEKG.Text = "EKG...";
      // 
      // automaticUpdater1
      // 
      this.automaticUpdater1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
      this.automaticUpdater1.ContainerForm = this;
      this.automaticUpdater1.DaysBetweenChecks = 7;
      this.automaticUpdater1.GUID = "00000000-0000-0000-0000-000000000000";
      this.automaticUpdater1.Location = new System.Drawing.Point(1059, 2);
      this.automaticUpdater1.Name = "automaticUpdater1";
      this.automaticUpdater1.Size = new System.Drawing.Size(16, 16);
      this.automaticUpdater1.TabIndex = 0;
      this.automaticUpdater1.wyUpdateCommandline = null;
      this.automaticUpdater1.UpdateSuccessful += new wyDay.Controls.SuccessHandler(this.automaticUpdater1_UpdateSuccessful);
      // 
      // FormOpenDentalA
      // 
      this.BackColor = System.Drawing.Color.White;
      this.ClientSize = new System.Drawing.Size(124, 30);
      this.ControlBox = false;
      this.Name = "FormOpenDentalA";
      this.Opacity = 0D;
      this.Load += new System.EventHandler(this.FormOpenDentalA_Load);
      ((System.ComponentModel.ISupportInitialize)(this.automaticUpdater1)).EndInit();
      this.ResumeLayout(false);

      

      } 

	
    /// <summary>
    /// Called by the host once its main form has loaded. The current patient is read from
    /// FormOpenDental.PatNumCur rather than from the argument.
    /// </summary>
    public static void Load_end(FormOpenDental sender, long patNum) {
      PatCur = Patients.GetPat(FormOpenDental.PatNumCur);

      formOpenDentalA = new FormOpenDentalA();
      formOpenDentalA.Owner = sender;
      // RemoveMenuItem does nothing while this flag is true.
      isStartingUp = true;
      
			ControlChart = new ControlChart();
			
      formOpenDentalA.automaticUpdater1.UpdateSuccessful += new wyDay.Controls.SuccessHandler(formOpenDentalA.automaticUpdater1_UpdateSuccessful);
      int menusBarHeight = 2;
      // Vertical offset for the updater icon: the scaled bar height multiplied by itself. For
      // example, if Scale(2) returns 3, the icon sits 9 pixels below the client panel's top.
      int zoomPackage = ((FormODBase)sender).LayoutManager.Scale(menusBarHeight) * ((FormODBase)sender).LayoutManager.Scale(menusBarHeight);
      // Fallback position used when the host has no control named "PanelClient".
      Point referenceMenusLocation = new Point(1059,2);
      foreach (Control sc in sender.Controls) {
        if (sc.Name=="PanelClient") {
          referenceMenusLocation=sc.Location;
        }
      }
      formOpenDentalA.automaticUpdater1.Size = ((FormODBase)sender).LayoutManager.ScaleSize(formOpenDentalA.automaticUpdater1.Size);
      // Places the icon 10 pixels from the right edge of the host's client area.
      formOpenDentalA.automaticUpdater1.Location = new System.Drawing.Point(sender.ClientSize.Width - 10, (referenceMenusLocation.Y + zoomPackage));

      // The updater control is added to the host window so it appears in the host's corner. The
      // helper form is shown and hidden around that step, so it ends up hidden.
      formOpenDentalA.Show();      
      sender.Controls.Add(formOpenDentalA.automaticUpdater1);
      formOpenDentalA.automaticUpdater1.BringToFront();
      formOpenDentalA.Hide();      
      
      Version thisAssemblyNum = Assembly.GetExecutingAssembly().GetName().Version;
      
      //Grab the "official" assembly num
      string assemblyNum = AnestheticRecords.GetAssemblyNum(); 
      // Version stored in anesthprefs. If reading it throws or returns empty, it falls back to the
      // running assembly's version, and the comparison below then does nothing.
      string assemblyNumFromINI = string.Empty;
      string executableNumFromDisk = thisAssemblyNum.ToString();
      
      try {
        //Try to get the assembly number from the table anesthprefs
        assemblyNumFromINI = AnesthPrefs.GetVersionNum();        
      } catch {
          assemblyNumFromINI = thisAssemblyNum.ToString();  
      }
      //If the assemblyNum from the .INI is empty, then read the assembly number from disk
      if (assemblyNumFromINI==string.Empty) assemblyNumFromINI=executableNumFromDisk;

      // Version's constructor throws if the stored text is not a valid version string, and nothing
      // here catches that.
      Version officialAssemblyNumber = new Version(assemblyNumFromINI);

      //Check if this computer has been updated but the .INI still reflects the old version
      if (thisAssemblyNum > officialAssemblyNumber) {
        AnesthPrefs.UpdateVersionNum(executableNumFromDisk);
      }
      //If the "official" assembly number is greater than the assembly on the local machine, then update the machine
      else if (thisAssemblyNum < officialAssemblyNumber) {  
        formOpenDentalA.automaticUpdater1.BringToFront();
        formOpenDentalA.automaticUpdater1.ForceCheckForUpdate();        
      }

      //Send version data to the licensing server.
      try {
        // Any failure of the version post, such as no network, is swallowed so that startup
        // continues.
        CheckVersionNum();
      } catch {
          
      }

			// Replaces the item built in InitializeComponent with a new one whose Name
			// "Anesthesia" is what RefreshMenuItems later searches for. The "&" makes A its access
			// key.
			OpenDental.UI.MenuItemOD item = menuItemAnesthesia = new OpenDental.UI.MenuItemOD();
			item.Text = "&Anesthesia";
			item.Name = "Anesthesia";
			item.Font = sender.Font;
			item.Size = ((FormODBase)sender).LayoutManager.ScaleSize(item.Size);

      // Look for the MenuMain object
      foreach (Control ctl in sender.Controls) {
        foreach (Control outerCtrl in ctl.Controls) {
          if (outerCtrl.Name == "menuMain") {
            // Once it's found, locate the MenuStrip object
            foreach (OpenDental.UI.MenuStripOD mso in outerCtrl.Controls) {
              if (mso.Name == "menuStripOD1") {
                // The order of the Add calls sets the dropdown order. RefreshMenuItems relies on
                // Anesthetic Record being first.
                mso.Items.Add(item);
                item.Add(menuItemAnestheticRecord);
                item.Add(menuItemVSMDashboard);
                item.AddSeparator();
                item.Add(menuItemAnesthLocations);
                item.Add(menuItemAnesthProvLocations);
                item.Add(menuItemAnesthSuppl);
                item.Add(menuItemAnesthMedsInventory);
                item.Add(menuItemAnesthPrintGroupedRxs);
                item.AddSeparator();
                item.Add(menuItemLicensing);
                item.Add(menuItemCheckForUpdates);
                item.Add(menuItemPreferences);
                item.AddSeparator();
                item.Add(menuItemBackupA);
                item.AddSeparator();
                item.Add(menuItemAbout);
              }
            }
          }
        }
      }
      
      try {
        // TurboActivateException from these calls shows a message and then ends the whole host
        // process with exit code 1.
        isActivated = turboActivate.IsActivated();
        IsGenuineResult result = turboActivate.IsGenuine(DaysBetweenChecks, GracePeriodLength, true, false);
        isGenuine = (result == IsGenuineResult.Genuine || result == IsGenuineResult.GenuineFeaturesChanged || result == IsGenuineResult.InternetError);

        if (!isGenuine && turboActivate.IsActivated()) {
          }
      } catch (TurboActivateException e) {
        System.Windows.Forms.MessageBox.Show("Failed to check if activated: " + e.Message);
        Environment.Exit(1);
        return;
      }

      //Check to see if the license is about to expire.
      Assembly assemblyKnob = Assembly.GetExecutingAssembly();
      FileVersionInfo fvi = FileVersionInfo.GetVersionInfo(assemblyKnob.Location);

      string version = String.Format("{0}.{1}"
          , fvi.FileMajorPart
          , fvi.FileMinorPart
      );      
      

      try {
        // A failed parse leaves licenseExpiresDate at its previous value.
        licenseExpiresDate = Convert.ToDateTime(turboActivate.GetFeatureValue("license_expires"));
      } catch {
      }

      TimeSpan timeLeftOnCurLicense = licenseExpiresDate - DateTime.Now;
      // Convert.ToInt32 rounds the value, so 19.6 days left becomes 20.
      int declaredDaysLeftOnCurrentLicense = Convert.ToInt32(timeLeftOnCurLicense.TotalDays);
      int daysLeftOnLicenseReminderNoLongerValid = 0;
      try {
        // Days until the stored reminder date. If the lookup or subtraction throws, the value
        // stays 0.
        daysLeftOnLicenseReminderNoLongerValid = Convert.ToInt32((AnesthLicensingReminders.GetReminderDate() - DateTime.Now).TotalDays);
        
      } catch {
      }
      bool isLicenseReminderValid = false;
      // Any nonzero rounded difference, including a negative one for a past date, counts as a
      // valid reminder. A reminder date within half a day of now rounds to 0 and counts as
      // invalid.
      if (daysLeftOnLicenseReminderNoLongerValid!=0) {
        isLicenseReminderValid = true;
      } 
      
      if (licenseExpiresDate < DateTime.Today) {
          licenseExpired = true;
      }
      // The reminder dialog opens when fewer than 30 days remain and either no reminder is valid
      // or the license has already expired. For example, 10 days left with a valid reminder shows
      // nothing, while an expired license shows the dialog even with a valid reminder.
      if (declaredDaysLeftOnCurrentLicense < 30 && (!isLicenseReminderValid || licenseExpired)) {
        FormLicensingReminder formY = new FormLicensingReminder(licenseExpiresDate);
        formY.ShowDialog();

      }

      // The trial path runs unless the license is both genuine and activated.
      bool showTrial = true;
      if (isGenuine && isActivated) {
        showTrial = false;
      }

      formOpenDentalA.ShowTrial(showTrial);
    }

    /// <summary>
    /// Sets the licensing menu text from isActivated before the early return, so the label is
    /// updated even when no trial is needed. When show is true, it starts or continues a trial.
    /// TurboActivate errors are ignored.
    /// </summary>
    private void ShowTrial(bool show) {
      if(isActivated) {
        menuItemLicensing.Text = "Deactivate license for this computer.";
      }
      else {
        menuItemLicensing.Text = "Reactivate license for this computer...";
      }

      if(!show) {
        return;
      }

      uint trialDays = 0;

      try {
        turboActivate.UseTrial(trialFlags);
        // Get the number of @remaining days if they are using a trial.
        trialDays = turboActivate.TrialDaysRemaining(trialFlags);
      }
      catch(TurboActivateException) { }
    }

    /// <summary>
    /// Builds the query-string URL and hands it to PostData. Exceptions propagate to the caller,
    /// and Load_end swallows them.
    /// </summary>
    private static void CheckVersionNum() {
      string user = "admin";
      string pw = "PASSWORD_PLACEHOLDER";
      string post = "username=" + user + "&password=" + pw;
      string checkVersionURL = "http://licensing.example/index.dna?" + post;
      PostData(checkVersionURL);
    }

    /// <summary>
    /// Returns the UTF-8 response body, or the exception message if anything fails, so callers
    /// cannot tell a body from an error text. The timeout is fixed at 30000 ms regardless of the
    /// timeout argument, and the credentials set in the try block replace the default ones.
    /// </summary>
    public static string GetResponseAsString(string URL, int timeout) {      
      HttpWebRequest request = (HttpWebRequest)WebRequest.Create(URL);
      request.AllowAutoRedirect = true;
      request.Timeout = 30000; // 30 seconds (this should be user configurable!)
      request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"; // we might want to simulate something we are not    
      // To avoid the server denying admittance to this request (unauthorized)
      // we must turn on PreAuthenticate by setting it to true
      request.PreAuthenticate = true;
      // If the server requires authentication then we must supply it:
      request.Credentials = CredentialCache.DefaultCredentials;
      // OR we can use our specific credentials 
      // preferred but might give a 401 response   
      
      WebResponse response = null;
      try {
        request.PreAuthenticate = true;
        request.Credentials = new NetworkCredential("admin", "PASSWORD_PLACEHOLDER");
        response = request.GetResponse();
        Stream s = response.GetResponseStream();
        Encoding enc8 = Encoding.GetEncoding("utf-8"); // make this user selectable
        StreamReader sr = new StreamReader(s, enc8);
        string data = sr.ReadToEnd();
        return data;
      }
      catch (Exception e) {
        return e.Message;
      }
    }     

    /// <summary>
    /// Posts the host and add-in versions, the product key, and the office name and email as form
    /// fields. It also stores the add-in version and its major.minor form in the static fields. The
    /// host version is read from OpenDental.exe in this assembly's folder as major.minor.build, for
    /// example "21.4.33".
    /// </summary>
    public static void PostData(string url) {
      string path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
      FileVersionInfo fileVersionInfo = FileVersionInfo.GetVersionInfo(path + "\\OpenDental.exe");
      string OD_VersionNum = fileVersionInfo.FileMajorPart.ToString() + "." + fileVersionInfo.FileMinorPart.ToString() + "." + fileVersionInfo.FileBuildPart.ToString();
      Version thisAssemblyVersion = Assembly.GetExecutingAssembly().GetName().Version;
      Version majMin = new Version(thisAssemblyVersion.Major, thisAssemblyVersion.Minor);
      versionNum = thisAssemblyVersion.ToString();
      versionNumMajMin = majMin.ToString();
      string EASy_VersionNum = versionNum;
      
      // This is a process-wide ServicePointManager setting, so it also applies to every later
      // request the host makes.
      System.Net.ServicePointManager.Expect100Continue = false; //make sure Expect100 is turned off! If it's on, this webrequest will FAIL!

      HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(url);

      // Sends the request as HTTP/1.0.
      webRequest.ProtocolVersion = HttpVersion.Version10;
      webRequest.Method = "POST";
      webRequest.AllowAutoRedirect = true;
      webRequest.Timeout = 30000; // 30 seconds (this should be user configurable!)
      webRequest.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"; // we might want to simulate something we are not    
      // To avoid the server denying admittance to this request (unauthorized)
      // we must turn on PreAuthenticate by setting it to true
      webRequest.PreAuthenticate = true;
      webRequest.ContentType = "application/x-www-form-urlencoded";
      // If the server requires authentication then we must supply it:
      webRequest.Credentials = new NetworkCredential("admin", "PASSWORD_PLACEHOLDER");

      //Send stuffs
      string licensenum = Anesthesia.FormOpenDentalA.turboActivate.GetPKey().ToString();
      string officeName = turboActivate.GetFeatureValue("OfficeName");
      string officeEmail = turboActivate.GetFeatureValue("OfficeEmail");
      string postData = "od_versionNum=" + OD_VersionNum + "&EASy_versionNum=" + EASy_VersionNum + "&licensenum=" + licensenum + "&OfficeName=" + officeName + "&OfficeEmail=" + officeEmail;
      byte[] data = Encoding.UTF8.GetBytes(postData);
      // The length is the byte count of the UTF-8 data, not the character count, so a field
      // containing "é" adds two bytes.
      webRequest.ContentLength = data.Length;
      Stream stream = webRequest.GetRequestStream();
      stream.Write(data, 0, data.Length);
      stream.Close();
      HttpWebResponse response = (HttpWebResponse)webRequest.GetResponse();
      stream = response.GetResponseStream();
      StreamReader reader = new StreamReader(stream);
      string htmlResult = HttpUtility.UrlDecode(reader.ReadToEnd());
      htmlResult = HttpUtility.HtmlDecode(reader.ReadToEnd());
      reader.Close();
      stream.Close();
      response.Close();
    }

    /// <summary>
    /// Forces an update check when more than 7 days have passed since the updater's last check and
    /// the updater is idle. For example, a last check 8 days ago with UpdateStepOn.Nothing triggers
    /// a check.
    /// </summary>
    public static void CheckEveryNDays() {
      const int _daysBetweenUpdateChecks = 7;
      bool curProcessUsingWyBuild = formOpenDentalA.automaticUpdater1.UpdateStepOn != UpdateStepOn.Nothing;
      if ((DateTime.Now - formOpenDentalA.automaticUpdater1.LastCheckDate).TotalDays > _daysBetweenUpdateChecks && !curProcessUsingWyBuild) { // we haven't checked yet
          formOpenDentalA.automaticUpdater1.ForceCheckForUpdate();
      }
    }

    /// <summary>
    /// Appends a saved-record count to the Anesthetic Record label. For example, 0 records leaves
    /// plain "Anesthetic Record", 1 gives " - 1 saved record", and 3 gives " - 3 saved records".
    /// The count is queried again to build the text.
    /// </summary>
    public static void RefreshMenuItems(object sender, long patNum) {
      int aRecords = AnestheticRecords.GetNumberOfIVRecords(patNum);
			string numOfRecords = string.Empty;
			if (aRecords==1) {
        numOfRecords = " - " + AnestheticRecords.GetNumberOfIVRecords(patNum).ToString() + " saved record";
      }
      else if(aRecords>1) {
        numOfRecords  = " - " + AnestheticRecords.GetNumberOfIVRecords(patNum).ToString() + " saved records";
      }
      
      // Owner is set in Load_end, so this method needs Load_end to have run first.
      formOD = (FormOpenDental)formOpenDentalA.Owner;

      foreach (Control rcc in formOD.Controls) {
        foreach (Control ctrl in rcc.Controls) {
          if (ctrl.Name=="menuMain") {
            foreach (OpenDental.UI.MenuStripOD mso in ctrl.Controls) {
              if (mso.Name=="menuStripOD1") {
                ToolStripItem[] anesItem = mso.Items.Find("Anesthesia", true);
                foreach (ToolStripMenuItem item in anesItem) {
									foreach (ToolStripMenuItem itemA in item.DropDownItems) {
										// The loop returns at the first dropdown item whose text
										// lacks "Anesthetic Record". Only a leading Anesthetic
										// Record item is relabeled, which matches the order built
										// in Load_end.
										if (itemA.Text.Contains("Anesthetic Record")) {
											itemA.Text=("Anesthetic Record" + numOfRecords);
										}
										else return;
									}
								}
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Opens the anesthetic record for FormOpenDental.PatNumCur. A PatNum of 0 shows a prompt and
    /// returns before any form opens.
    /// </summary>
    public void menuItemAnestheticRecord_Click(object sender,EventArgs e) {
      patNum=FormOpenDental.PatNumCur;
      AnestheticData aData = new AnestheticData();
      Patient PatCur =Patients.GetPat(patNum);
      
      if (patNum==0) {        
        DialogResult myDialogResult;  

		    myDialogResult = MessageBox.Show("Please select a patient", "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
        return;
      }      

      // The per-PC preference decides whether the About splash is suppressed on this machine.
      isHidden = Convert.ToBoolean(AnesthPCPrefs.CreateObject(thisPCName));
      
      if (!isHidden) {        
        FormAbout FormA = new FormAbout(this);
        FormA.Show();
		  #pragma warning disable IDE0059
	        DateTime dateTimeNow=System.DateTime.Now;
		  #pragma warning restore IDE0059
		  // Pumps messages for three seconds so the non-modal splash can paint and the UI stays
		  // responsive, then disposes the splash before the record form opens.
		  while (System.DateTime.Now < dateTimeNow.AddSeconds(3)) {
          Application.DoEvents();
        }
        FormA.Dispose();
      } 
      FormAnesthesia form = new FormAnesthesia(PatCur,aData);
      form.ShowDialog();
      form.Dispose();
    }

    public void menuItemVSMDashboard_Click(object sender, EventArgs e) {
      Cursor.Current = Cursors.Default;      
      FormVSMDashboard FormV = new FormVSMDashboard(string.Empty,0,false);
      FormV.ShowDialog();
      FormV.Dispose();
    }

    public void menuItemBackupA_Click(object sender, EventArgs e) {
      Cursor.Current=Cursors.Default;
			FormBackup FormB = new FormBackup();
      FormB.ShowDialog();      
    }

    /// <summary>
    /// Sheet-printing hook. When the patient has no home phone and the field is "pat.HmPhone", the
    /// wireless phone is printed instead. If both phones are empty, the field is printed empty.
    /// </summary>
    public static void FixMissingPhoneNumOnRx(SheetPrinting sender, SheetField rXFields, long patNum) {
      Patient pt = Patients.GetPat(patNum);
      if (pt.HmPhone == string.Empty && rXFields.FieldName=="pat.HmPhone") rXFields.FieldValue=pt.WirelessPhone;
    }


    /// <summary>
    /// Both user numbers come from Security.CurUser.UserNum, so the condition holds and the save
    /// runs with ProcNum 0.
    /// </summary>
    public static void SaveFirstUser() { 
      long curUser = Security.CurUser.UserNum;  //The current user      
      long firstUser = Security.CurUser.UserNum; //UserNum of the original user
      long procNum = 0;
      if (curUser == firstUser) {
        AnesthPrefs.SaveFirstUser(procNum, curUser, firstUser);
      }
    }

    /// <summary>
    /// If the lookup throws, the current user is returned, so LockNote then treats an existing lock
    /// as the current user's own.
    /// </summary>
    public static long GetFirstUser(long procNum) {
      long curFirstUserNum=0;
      try {
        curFirstUserNum = AnesthPrefs.GetFirstUser(procNum);        
      }
      catch { 
        curFirstUserNum = Security.CurUser.UserNum;
      }
      return curFirstUserNum;
    }

    /// <summary>
    /// On a web client, the call is forwarded to the server through Meth. Otherwise it follows the
    /// lock row to userod, then to employee, and joins the first and last names, for example "Ann
    /// Lee".
    /// </summary>
    public static String GetFirstUserName(long procNum) {
      if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
        return Meth.GetString(MethodBase.GetCurrentMethod(),procNum);
      }
      string command = "SELECT LoggedInUser FROM anesthproclock WHERE ProcNum = "+procNum+" AND PatNum = "+FormOpenDental.PatNumCur;
      long userNum = Convert.ToInt64(DataCore.GetScalar(command));
      command = "SELECT EmployeeNum FROM userod WHERE UserNum = "+SOut.Long(userNum);
      long employeeNum = Convert.ToInt64(DataCore.GetScalar(command));      
      string userName = string.Empty;
      command = "SELECT FName FROM employee WHERE EmployeeNum = '" + SOut.Long(employeeNum) + "'";  
      string firstName = DataCore.GetScalar(command);
      command = "SELECT LName FROM employee WHERE EmployeeNum = '" + SOut.Long(employeeNum) + "'";  
      string lastName = DataCore.GetScalar(command);      
      userName = (SOut.String(firstName) +" "+ SOut.String(lastName));

      // A single space means the first and last names both came back empty, so the login name is
      // used instead.
      if (userName == " ") {
        command = "SELECT UserName FROM userod WHERE UserNum = '" + SOut.Long(userNum) + "'"; 
        userName = DataCore.GetScalar(command);
      }
      return userName;
		}

    /// <summary>
    /// Guards the procedure edit form. If another user holds the lock, the form is disposed. If the
    /// current user holds it, the user may release it or have the form disposed. If no lock is
    /// held, this PC and user take the lock for the current patient. The lock state comes from
    /// GetProcLock, which only sees rows whose PatNum is the current patient.
    /// </summary>
    public static void LockNote(object sender, OpenDentBusiness.Procedure procCur, FormProcEdit FormP) {
      if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
        Meth.GetVoid(MethodBase.GetCurrentMethod(),sender,procCur,FormP);
        return;
      }
      long procNum = procCur.ProcNum;
      long curUser = Security.CurUser.UserNum;
      long firstUser = GetFirstUser(procNum);
      bool procLocked = GetProcLock(procNum);
      string workStation = GetLockingWorkstation(procNum);
      if (procLocked && firstUser != curUser) {  //Check to see if the procedure is already being viewed by a different user, if so, close the Treatment form.
        string userName = GetFirstUserName(procNum);

        workStation = GetLockingWorkstation(procNum);
        DialogResult result = MessageBox.Show(Lan.g(formOpenDentalA, "Unable to edit record while it is open on another workstation (" + SOut.String(workStation) + ", " + SOut.String(userName) + ")" + "\r\n\r\nIf you think this message is in error, please ask the user who has locked this note to unlock it for you."), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);
        FormP.Dispose();
      }
      else if (procLocked && firstUser == curUser) {
        workStation = GetLockingWorkstation(procNum);
        DialogResult result = MessageBox.Show(Lan.g(formOpenDentalA, "You already have this record open at another workstation (" + SOut.String(workStation) + ")"), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);
        // The first box offers only OK, so the release question follows it, and any answer other
        // than Yes disposes the form.
        if (result == DialogResult.OK) {
          result = MessageBox.Show(Lan.g(formOpenDentalA, "Release Procedure Lock?" + "\r\n\r\n" + "This should only be done if a procedure code is improperly" + "\r\n" + "locked, eg., following a crash. Otherwise, your changes might be overwritten by another user who still has the note open at another workstation."), "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
        }
        if (result != DialogResult.Yes) {
          FormP.Dispose();
        }
        else {
          // Releases the lock unless keepProcLocked is set, and leaves the edit form open.
          ReleaseProcLock(sender, procCur);
        }

      }
			else {				
        // Keeps the original number, because procNum is overwritten by the lookup below.
        long proc1 = procNum; //Create a temporary long that we can use to transmit the procedure number to the command as a string.

        // Any failure of the lookup counts as no existing row, which leads to an INSERT.
        try { //If there already is a value in the table, change it, otherwise create it.
          string command = "SELECT ProcNum FROM anesthproclock WHERE ProcNum = '" + SOut.Long(procNum) + "'";
          procNum = Convert.ToInt64(DataCore.GetScalar(command));          
        }
        catch {
          procNum = 0;
        }

        if (procNum == 0) {
          string command = "INSERT INTO anesthproclock(ProcNum,LoggedInUser,PatNum,PCName,IsLockedProc) VALUES ('" + SOut.Long(proc1) + "','" + SOut.Long(firstUser) + "','" + SOut.Long(FormOpenDental.PatNumCur) + "','" + SOut.String(thisPCName) + "','" + SOut.Bool(true) + "')";
          DataCore.GetScalar(command);
        }
        else {
          // Reuses the existing row by moving it to this user, patient and PC and marking it
          // locked again.
          string command = "UPDATE anesthproclock SET LoggedInUser = " + firstUser + ", PatNum = " + FormOpenDental.PatNumCur + ", PCName = '" + SOut.String(thisPCName) + "', IsLockedProc = true WHERE ProcNum = " + procNum;
          DataCore.NonQ(command);
        }
      }
    }

    public static string GetPCName(long thisProc) {
      return AnesthPrefs.GetPCName(thisProc);
    }

    /// <summary>
    /// On a web client, the call is forwarded through Meth. Only rows for the current patient
    /// count, and releasing sets PatNum to 0, so a released row reads as unlocked here. A failed
    /// query reads as unlocked, and any nonzero value reads as locked.
    /// </summary>
    public static bool GetProcLock(long thisProc) {
      if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
        return Meth.GetBool(MethodBase.GetCurrentMethod(),thisProc);
      }
      string command = string.Empty;
      long locked = 0;
      try {
        command = "SELECT IsLockedProc FROM anesthproclock WHERE ProcNum = "+thisProc+" AND PatNum = "+FormOpenDental.PatNumCur;
        locked = Convert.ToInt64(DataCore.GetScalar(command));
      } 
			catch {
        locked = 0;
      }
      bool qry2 = Convert.ToBoolean(locked);
      return qry2;
    }

    /// <summary>
    /// Returns the PC name of the locked row for this procedure and the current patient, or an
    /// empty string when the query fails.
    /// </summary>
    public static string GetLockingWorkstation(long thisProc) {
      if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
        return Meth.GetString(MethodBase.GetCurrentMethod(),thisProc);
      }
      string command = string.Empty;
      string pcName = string.Empty;
      try {
        command = "SELECT PCName FROM anesthproclock WHERE ProcNum = " + thisProc + " AND PatNum = " + FormOpenDental.PatNumCur + " AND IsLockedProc = true";
        pcName = DataCore.GetScalar(command);
      } catch {

      }
      return pcName;
    }
           
    /// <summary>
    /// Clears only the current user's lock row for this procedure, unless keepProcLocked is set. It
    /// then rebuilds the static ControlChart created in Load_end and resets the flag. For a
    /// treatment-planned procedure, it also deletes the patient's Missing tooth initial for that
    /// tooth and ignores any error.
    /// </summary>
    public static void ReleaseProcLock(object sender,OpenDentBusiness.Procedure procCur) {
      if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
        Meth.GetVoid(MethodBase.GetCurrentMethod(),sender,procCur);
        return;
      }      
      if (!keepProcLocked) {
        long procNum=procCur.ProcNum;
        string command = "UPDATE anesthproclock SET PatNum = 0, IsLockedProc = 0 WHERE LoggedInUser ='" + SOut.Long(Security.CurUser.UserNum) + "' AND ProcNum = '" + SOut.Long(procNum)+"'";
        DataCore.NonQ(command);
      }
      
        ControlChart.CreateControl();
        ControlChart.InitializeOnStartup();
        ControlChart.RefreshModuleScreen(false);
        ControlChart.FillProgNotes(false, true, false, false, true);
        keepProcLocked = false;
      
      if(procCur.ProcStatus==OpenDentBusiness.ProcStat.TP) {      
        try {
          string commandA = "DELETE FROM toothinitial WHERE PatNum = '" + SOut.Long(procCur.PatNum) + "' AND ToothNum = '" + SOut.String(procCur.ToothNum) + "' AND InitialType = @p0";
          DataCore.NonQ(commandA, (int)ToothInitialType.Missing);
        }
        catch {

        }
      }
    }

    /// <summary>
    /// Clears the lock only when the edit form was cancelled. The ControlChart argument is replaced
    /// by the host's own chart control, found by name, which is then refreshed.
    /// </summary>
    public static void ReleaseProcLock(object sender,OpenDentBusiness.Procedure procCur,FormProcEdit formP,ControlChart ControlChart) {
      if(RemotingClient.RemotingRole==RemotingRole.ClientWeb) {
        Meth.GetVoid(MethodBase.GetCurrentMethod(),sender,procCur,formP,ControlChart);
        return;
      }
      if (formP.DialogResult == DialogResult.Cancel && !keepProcLocked) {        
        long procNum=procCur.ProcNum;
        string command = "UPDATE anesthproclock SET PatNum = 0, IsLockedProc = 0 WHERE LoggedInUser ='" + SOut.Long(Security.CurUser.UserNum) + "' AND ProcNum = '" + SOut.Long(procNum) + "'";
 				DataCore.NonQ(command);
      }
      try {
        foreach (Control ctrl in formOpenDentalSender.Controls) {
          if (ctrl.Name == "ControlChart") {
            ControlChart = (ControlChart)ctrl;
            ControlChart.RefreshModuleScreen(false);
          }
        }
      } catch {
      }
      keepProcLocked = false;
    }
    
    
    /// <summary>
    /// Deletes the Missing tooth initial for the procedure's patient and tooth. Any database error
    /// is ignored.
    /// </summary>
    public static void RevertMissingToothGraphic(object sender,OpenDentBusiness.Procedure procCur) {
      if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
        Meth.GetVoid(MethodBase.GetCurrentMethod(),sender,procCur);
        return;
      }
      try {
        string comm3 = "DELETE FROM toothinitial WHERE PatNum = '" + SOut.Long(procCur.PatNum) + "' AND ToothNum = '" + SOut.String(procCur.ToothNum) + "' AND InitialType = @p0";
 			  DataCore.GetScalar(comm3, (int)ToothInitialType.Missing);
      }
      catch {

      }        
    }


    /// <summary>
    /// Host hook that picks one half of a template note by arch. With no old note, it loads the
    /// default note for the provider and code and splits it on "\n+-+\n". For example, "Upper
    /// text\n+-+\nLower text" gives "Upper text" and "Lower text". Without the delimiter, both
    /// halves stay as the whole note, because indexing [1] throws and is caught.
    /// </summary>
    public static void UpperLowerNoteFix(Procedures sender, OpenDentBusiness.Procedure procCur, OpenDentBusiness.Procedure procOld) {
      if (procOld.Note == string.Empty || procOld.Note == null) {
        procCur.Note = ProcCodeNotes.GetNote(procCur.ProvNum, procCur.CodeNum,default(OpenDentBusiness.ProcStat),false);  
        beforeDelim = procCur.Note;
        afterDelim = procCur.Note;
        string[] delim = {"\n+-+\n"};
        string[] noteArray = beforeDelim.Split(delim, StringSplitOptions.None);
        beforeDelim = noteArray[0];
        try {
          afterDelim = noteArray[1];
        }
        catch {
        }

        // With no tooth number, the whole template stays as the note.
        if (procCur.ToothNum == string.Empty) {
          return;
        }        
      }
      else {
        // With an existing note, both halves are the old note, so the arch branches cannot split
        // it.
        beforeDelim = procOld.Note;
        afterDelim = procOld.Note;
      }

      string noteBefore = beforeDelim;
      string noteAfter = afterDelim;

      // UR accepts runs of a–j, each optionally followed by S. LL is a single character class, so
      // it accepts any run of k–t, K–T or S, such as "K", "KS" or "LM".
      Regex UR = new Regex("^([a-jA-J]S?)*$");
      Regex LL = new Regex("^[k-tK-TKSLSMSNSOSPSQSRSSSTS]*$");
      // Numeric teeth: "12" and "55" take the upper half, while any value of 17 or more, such as
      // "20" or "70", takes the lower half. A tooth number that matches neither pattern and is not
      // numeric makes Convert.ToInt64 throw.
      if (procCur.ToothNum != string.Empty) {
        if (UR.IsMatch(procCur.ToothNum)) {
          if (procCur.Note != procOld.Note) procCur.Note = noteBefore;
        }
        else if (LL.IsMatch(procCur.ToothNum)) {
          if (procCur.Note != procOld.Note) procCur.Note = noteAfter;
        }
        else if (Convert.ToInt64(procCur.ToothNum) <= 16 ||
          (Convert.ToInt64(procCur.ToothNum)>=51 && Convert.ToInt64(procCur.ToothNum)<=66)) {
          procCur.Note = noteBefore;
        }
        else if (Convert.ToInt64(procCur.ToothNum) >= 17 || 
          (Convert.ToInt64(procCur.ToothNum) >= 67 && Convert.ToInt64(procCur.ToothNum) <= 82)) {
          procCur.Note = noteAfter;
        }

      }
      else if (procCur.Note != string.Empty) {
        procCur.Note = procOld.Note;
      }
    }

    /// <summary>
    /// When the patient has a chart number, it is appended to the first header line, for example "
    /// Patient ID#:1234". A logo JPEG from the executable's folder is then drawn at (80,20), and
    /// nothing is drawn if the file is missing or unreadable. The array is changed in place and
    /// returned.
    /// </summary>
    public static string[] EditPageHeader(Patient PatCur, PrintPageEventArgs e, Graphics g,string[] text) {
      string chartNumber = "  Patient ID#:" + PatCur.ChartNumber;
      if(PatCur.ChartNumber == string.Empty) {
        text[0] = text[0];
      }
      else {
        text[0] = text[0] + chartNumber;
      }

      try {
        string pathNoLogo = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath),"AspenLogo.jpg");
        Image testImage = Image.FromFile(pathNoLogo);
        Point testPoint = new Point(80,20);
        g.DrawImage(testImage,testPoint);
      }
      catch {
      }
      return text;
    }

    /// <summary>
    /// Same arch selection as the procedure-update hook, but also triggered when the current note
    /// is empty. It saves through Procedures.Update and writes the resulting note back into the
    /// text box.
    /// </summary>
    public static void UpperLowerNoteFixFromMenu(object sender, OpenDentBusiness.Procedure procCur, OpenDentBusiness.Procedure procOld, ODtextBox textNotes) {
      string currentNotes = textNotes.Text;
      OpenDentBusiness.Procedure procOldThis=procOld;

      if ((procOld.Note == string.Empty || procCur.Note == string.Empty) || procOld.Note == null) {
        procCur.Note = ProcCodeNotes.GetNote(procCur.ProvNum, procCur.CodeNum, default(OpenDentBusiness.ProcStat), false);
        beforeDelim = procCur.Note;
        afterDelim = procCur.Note;
        string[] delim = { "\n+-+\n" };
        string[] noteArray = beforeDelim.Split(delim, StringSplitOptions.None);
        beforeDelim = noteArray[0];
        try {
          afterDelim = noteArray[1];
         }
        catch {
        }

        // With no tooth number, the whole template is saved and shown.
        if (procCur.ToothNum == string.Empty) { 
          Procedures.Update(procCur, procOld, false, false, false);
          textNotes.Text = procCur.Note;
          return;
        }
      }
      else {
        beforeDelim=procOld.Note;
        afterDelim=procOld.Note;
      }
      string noteBefore = beforeDelim;
      string noteAfter = afterDelim;
      Regex UR = new Regex("^([a-jA-J]S?)*$");
      Regex LL = new Regex("^[k-tK-TKSLSMSNSOSPSQSRSSSTS]*$");
      if (procCur.ToothNum != string.Empty) {
        if (UR.IsMatch(procCur.ToothNum)) {
          if (procCur.Note != procOld.Note) procCur.Note = noteBefore;
          if (procCur.Note != string.Empty) {
            // Clearing the old note makes the copy passed to Procedures.Update differ from the new
            // note.
            procOld.Note = string.Empty;
          }
        }
        else if (LL.IsMatch(procCur.ToothNum)) {
          if (procCur.Note != procOld.Note) procCur.Note = noteAfter;
          if (procCur.Note != string.Empty) {
            procOld.Note = string.Empty;
          }
        }
        else if (Convert.ToInt64(procCur.ToothNum) <= 16 ||
          (Convert.ToInt64(procCur.ToothNum) >= 51 && Convert.ToInt64(procCur.ToothNum) <= 66)) {
          if (procCur.Note != procOld.Note) procCur.Note = noteBefore;
          if (procCur.Note != string.Empty) {
            procOld.Note = string.Empty;
          }
        }
        else if (Convert.ToInt64(procCur.ToothNum) >= 17 ||
          (Convert.ToInt64(procCur.ToothNum) >= 67 && Convert.ToInt64(procCur.ToothNum) <= 82)) {
          if (procCur.Note != procOld.Note) procCur.Note = noteAfter;
          if (procCur.Note != string.Empty) {
            procOld.Note = string.Empty;
          }
        }
      }
      else if (procCur.Note != string.Empty) {
        procCur.Note = procOld.Note;
      }
      // Every path that reaches this point saves the procedure and refreshes the text box.
      Procedures.Update(procCur, procOld, false, false, false);
      textNotes.Text = procCur.Note;
    }

    public void menuItemAnesthLocations_Click(Object sender, EventArgs e) {
      Cursor.Current = Cursors.Default;      
      FormAnesthLocations FormA = new FormAnesthLocations();
      FormA.ShowDialog();
    }

    public void menuItemAnesthProvLocations_Click(Object sender, EventArgs e) {
      Cursor.Current=Cursors.Default;
      // Replaces the stored user object with a new empty one before the dialog opens.
      userCur = new Userod();
      FormAnesthProvLocations FormA = new FormAnesthProvLocations();
      FormA.ShowDialog();
    }

    public void menuItemAnesthSuppl_Click(Object sender, EventArgs e) {
      Cursor.Current = Cursors.Default;
      FormAnesthMedSuppliers FormM = new FormAnesthMedSuppliers();
      FormM.ShowDialog();
    }

    public void menuItemAnesthMedsInventory_Click(Object sender,EventArgs e) {
      Cursor.Current = Cursors.Default;
      FormAnesthMedsInventory FormM = new FormAnesthMedsInventory();
      FormM.ShowDialog();
    }

    /// <summary>
    /// Requires the RxCreate permission and a selected patient before opening the
    /// grouped-prescription dialog. Nothing further happens unless that dialog returns OK.
    /// </summary>
    public void menuItemAnesthPrintGroupedRxs_Click(Object sender, EventArgs e) {
      if (!Security.IsAuthorized(Permissions.RxCreate)) {
        return;
      }

      PatCur = Patients.GetPat(FormOpenDental.PatNumCur);      

      Cursor.Current = Cursors.Default;

      if (PatCur == null) {
        DialogResult myDialogResult2; 
        myDialogResult2 = MessageBox.Show("Please select a patient", "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
        return;
      }

      FormAnesthPrintGroupRx FormG = new FormAnesthPrintGroupRx(this,null,null,PatCur,null);
      FormG.ShowDialog();

      if (FormG.DialogResult != DialogResult.OK) {
        return;
      }

      //The idea here is to fire the Module Selected event in the control chart, so that the TP procedures are deleted from view.
      
      try {
        // Any failure while finding or refreshing the chart is swallowed, and the log entry below
        // is still written.
        foreach (Control ctrl in formOpenDentalSender.Controls) {
          if (ctrl.Name == "ControlChart") {
            ControlChart ControlChart = (ControlChart)ctrl;
            ControlChart.ModuleSelected(PatCur.PatNum, false);
          }
        }
      }
      catch {
      }     
   
      SecurityLogs.MakeLogEntry(Permissions.RxCreate, PatCur.PatNum, "Created prescription.");
                      
    }

    /// <summary>
    /// Starts an update check right away, ignoring the 7-day interval.
    /// </summary>
    public void menuItemCheckForUpdates_Click(object sender, EventArgs e) {       
      formOpenDentalA.automaticUpdater1.ForceCheckForUpdate();

    }

    /// <summary>
    /// Whatever the dialog result, its data is saved into a new AnesthPreference held in the static
    /// anesthPref.
    /// </summary>
    public void menuItemPreferences_Click(Object sender, EventArgs e) {
      PatCur = Patients.GetPat(FormOpenDental.PatNumCur);
      FormAnesthPrefs FormP = new FormAnesthPrefs(PatCur);
      FormP.ShowDialog();
      anesthPref = new AnesthPreference();
      FormP.SaveData(anesthPref);  //Apply any changes that have been made.
      
    }

    /// <summary>
    /// Toggles between activated and not activated. Deactivation errors are ignored and the flag is
    /// cleared. For activation, after an in-process attempt whose errors are ignored,
    /// turboActivate.exe is launched. isActivated stays false until p_Exited confirms activation.
    /// </summary>
    public void menuItemLicensing_Click(Object sender, EventArgs e) {
      if(isActivated) {
        try {
          turboActivate.Deactivate(false);
        }
        catch {
        }
        menuItemLicensing.Text = "Reactivate license for this computer...";
        isActivated = false;
      }
      else {
        try {
          turboActivate.Activate();
        }
        catch {
        }
        Process p = new Process();

        p.StartInfo.FileName = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "turboActivate.exe");
        p.EnableRaisingEvents = true;
        p.Exited += new EventHandler(p_Exited);
        p.Start();
        menuItemLicensing.Text = "Deactivate license for this computer...";
      }
    }

    /// <summary>
    /// Process.Exited fires on a thread-pool thread. CreateControl makes sure the form has a
    /// handle, so Invoke can marshal the menu update onto the UI thread.
    /// </summary>
    public void p_Exited(object sender, EventArgs e) {
      ((Process)sender).Exited -= new EventHandler(p_Exited);

      if(turboActivate.IsActivated()) {
        CreateControl();
        Invoke(new TAIsActivatedDelegate(TAIsActivated));
      }
    }

    public delegate void TAIsActivatedDelegate();

    /// <summary>
    /// Runs on the UI thread through Invoke and records the confirmed activation.
    /// </summary>
    public void TAIsActivated() {
      menuItemLicensing.Text = "Deactivate license for this computer...";
      isActivated = true;
    }

    public void menuItemAbout_Click(Object sender,EventArgs e) {
      Cursor.Current = Cursors.Default;      
      // Opened with no owner, unlike the splash in the Anesthetic Record handler, which passes
      // this form.
      FormAbout FormA = new FormAbout(null);
      FormA.ShowDialog();
    }

		public void menuItemSupportInfo_Click(Object sender,EventArgs e) {
			Cursor.Current=Cursors.Default;
			FormSupportInfo CS = new FormSupportInfo();
			CS.ShowDialog();
		}
			
	  public void menuItemAnesthesia_Click(Object sender, EventArgs e) {
		  
			Cursor.Current = Cursors.Default;
			
			// Uses the static PatCur last set by Load_end, Preferences or the grouped-Rx handler.
			RefreshMenuItems(sender, PatCur.PatNum);
	  }

    public void menuItemBackUp_Click(Object sender, EventArgs e) {
      Cursor.Current=Cursors.Default;
      FormBackup FormB = new FormBackup();
      FormB.ShowDialog();
    }

    public void automaticUpdater1_UpdateSuccessful(object sender, SuccessArgs e) {
      // Stores the updater's change log through AnestheticRecords.
      SaveChanges(automaticUpdater1.Changes);

    }

    public void automaticUpdater1_UpdateAvailable(object sender, SuccessArgs e) {
      // Installs the downloaded update immediately.
      automaticUpdater1.InstallNow();     
    }

    public void SaveChanges(string changeLog) {
      AnestheticRecords.SetChangeLogInfo(changeLog);
    }

    public void LoadSettings() {
    }

    public void automaticUpdater1_ClosingAborted(object sender, EventArgs e) {
      LoadSettings();

    }

    public void am_Idle(object sender,EventArgs e) {
      // Reselects the chart module for the current patient on the second chart instance.
      ControlChart2.ModuleSelected(FormOpenDental.PatNumCur);
    }

    public void FormOpenDentalA_Load(Object sender,EventArgs e) {
    }

    public static bool isStartingUp;

    public static AnesthPreference anesthPref;

    /// <summary>
    /// When not starting up and the backup item is turned off, removes the last submenu item. The
    /// loop runs once, because tester1 is decremented away from totalSubMenuItems. For example, a
    /// total of 12 removes index 11. A failed removal, such as at index -1, is ignored.
    /// </summary>
    public static void RemoveMenuItem(MenuItem subMenuItem) {
      int tester1 = totalSubMenuItems;
      if (!isStartingUp) {
        if (!AnesthPrefs.GetAddBackupMenuItem()) {
          while (tester1 == totalSubMenuItems) {
            try {
              subMenuItem.MenuItems.RemoveAt(totalSubMenuItems - 1);
            }
            catch {

            }
            tester1--;
          }
        }
      }
      runOnce = false;
    }    
		public static bool runOnce = false;
		/// <summary>
		/// Read by RemoveMenuItem to find the index of the last submenu item.
		/// </summary>
		public static int totalSubMenuItems = 0;
		public static bool addedMenuRemoved = false;
    public static string text;

    public static bool logOff = true;//Should the user be logged off from the program with a timeout feature 
    /// <summary>
    /// Set by PostData to the full add-in version, while versionNumMajMin holds only its
    /// major.minor part.
    /// </summary>
    private static string versionNum;
    private static string versionNumMajMin;
    
    public static Size ScaledSize(object sender, OpenDental.UI.MenuOD menuMain) {
      // Returns the menu's current size unchanged.
      Size menuSize = menuMain.Size;
      return menuSize;
    }

    /// <summary>
    /// Divides the base 19×32 size by zoom/100, rounding to even. For example, zoom 125 gives
    /// 15×26. A zoom of 0 throws DivideByZeroException, which is caught and restores 19×32, and the
    /// explicit check below sets the same size.
    /// </summary>
    public static void ScaleMenus(object sender, int zoom) {
      Decimal scaleFactor = (Decimal)zoom / 100;
      Decimal temp = 0.0M;
      Decimal temp2 = 0.0M;      
      try {
        temp = 19;
        temp /= scaleFactor;
        menuItemAnesthesia.Height = Convert.ToInt32(temp);

        temp2 = 32;        
        temp2/=scaleFactor;
        menuItemAnesthesia.Width = Convert.ToInt32(temp2);
      }
      catch {
          menuItemAnesthesia.Height = 19;
          menuItemAnesthesia.Width = 32;
      }
      if (zoom == 0) {
        menuItemAnesthesia.Height = 19;
        menuItemAnesthesia.Width = 32;
      }
      
    }

    public static int Zoom(object sender, int Zoom) {
      // Returns the zoom value unchanged.
      int newZoom = Zoom;
      return newZoom;
    }
         
    
  }

}
