/*
 * Connects the anesthesia plugin to the host program's hook points. Setting Host stores the form
 * and starts the anesthesia database conversion. After that, the host calls HookMethod and
 * HookAddCode with a hook name and loosely typed parameters. Each recognised name casts those
 * parameters and hands the work to helper classes such as FormOpenDentalA, ContrChartA, ContrApptA
 * and FormProcEditA, most of them only when the matching AnesthPrefs switch is on. Several cases
 * reload the current patient's procedures into the static ProcList first. HookException logs
 * errors and warns the user.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using CodeBase;
using OpenDentBusiness;
using OpenDental;
using System.Drawing.Printing;
using INIFile;
using OpenDental.Bridges;
using DataConnectionBase;

namespace Anesthesia {
	public class Plugin : PluginBase {
		/// <summary>
		/// Passed to MsgBox.Show as the context of the plugin's error message.
		/// </summary>
		public static String LanThis = "AnesthesiaPlugin";
		private Form host;
    public static FormProcEditA formProcEditA;

    public AnestheticData AnesthDataCur;
    public AnestheticRecord AnestheticRecordCur;
    public Patient PatCur;

    public string SourceDirectory;
		public string DestDirectory;

		public System.ComponentModel.IContainer components;
		public long patNum;

		/// <summary>
		/// Every assignment of the host form also calls ConvertAnesthDatabase.Begin, not just the
		/// first one.
		/// </summary>
		public override Form Host {
			get { return host; }
			set {
				host = value;
				ConvertAnesthDatabase.Begin();
			}
		}
    //---------------SHARED VARIABLES
    public wyDay.Controls.AutomaticUpdater automaticUpdater1;
    /// <summary>
    /// Static fields are shared by every Plugin instance and across hooks; ProcList, textNotes and
    /// ControlChart are overwritten by the hook cases below.
    /// </summary>
    public static OpenDentBusiness.Procedure _procCur;
    public static List<Procedure> ProcList;
    public static ODtextBox textNotes;
    public bool addEnhancedMenuItems;
		public bool addedMenuRemoved;
		public bool enhancedMenuItemsAdded;

		public FormOpenDental formOpenDental;

    public ContrChartA ContrChartA;
    public static ControlChart ControlChart;
    public static ControlChart ControlChart2;
    public EventArgs e;
    public Graphics g;
    /// <summary>
    /// Set after the first dynamic chart refresh, so ContrChartA.ModuleSelected_end runs at most
    /// once for this Plugin instance.
    /// </summary>
    public bool runOnce;
    public static string text;
    public static string localNote;
    public ButtonClicked_EventArgs f;
    //---------------END SHARED VARIABLES
    public override bool HookMethod(object sender, string hookName, params object[] parameters) {
			// Only the chart print-page hook is handled here; its parameters must be the patient,
			// print arguments, graphics and header lines, in that order. It returns true, and any
			// other name returns false.
			switch(hookName) {
				case "ControlChart.pd2_PrintPage_middle":
					FormOpenDentalA.EditPageHeader((Patient)parameters[0], (PrintPageEventArgs)parameters[1],
						(Graphics)parameters[2], (string[])parameters[3]);
					return true;
			}
			return false;
		}

    #region ADD CODE
    public override bool HookAddCode(object sender, string hookName, params object[] parameters) {

      // Each case's casts assume the host passes parameters in the order shown; exceptions from
      // casts or helpers propagate unless a try block surrounds them.
      switch (hookName) {
        case "ContrAppt.contrApptPanel_SelectedApptChanged_patientchanged_end":
        // Menu refresh failures are ignored, so the hook still returns true when the selected
        // appointment's patient changes.
        try {
							FormOpenDentalA.RefreshMenuItems(sender, FormOpenDental.CurPatNum);
						} catch { }

						return true;
        #region NEW CODE
        case "ContrChart.gridProg_MouseUp_end":
          if (AnesthPrefs.AddEnhancedMenuItems()) {
            // A new ContrChartA is created on every mouse-up and kept in the ContrChartA field.
            ContrChartA = new ContrChartA();
						ContrChartA.AddEnhancedMenu((ControlChart)sender, (ContextMenu)parameters[0], (OpenDental.UI.GridOD)parameters[1], (Patient)parameters[2]);
          }
          return true;


        case "ContrChart.ModuleSelected_end":
          ContrChartA = new ContrChartA();
          // The sender is cached in the static ControlChart; x then becomes its ParentForm, but
          // stays the chart itself if reading ParentForm throws.
          object x = sender;
          ControlChart = (ControlChart)x;
          try {
            x = ControlChart.ParentForm;
          } catch { }
          // With DynChartRefresh on, the refresh runs on the first module selection only; later
          // selections skip it because runOnce stays true.
          if (AnesthPrefs.DynChartRefresh() && !runOnce) {
            ContrChartA.ModuleSelected_end((FormOpenDental)x, FormOpenDental.CurPatNum);
            runOnce = true;
          }
          return true;
				#endregion
				case "ContrChart.gridProg_CellDoubleClick_proc":
					if (AnesthPrefs.ProcNoteLock()){ // Automatically lock Procedure note at click
							// The current patient's procedures are reloaded before the note is
							// locked, and the computer cache is refreshed afterwards.
							ProcList = Procedures.Refresh(FormOpenDental.CurPatNum);
							FormOpenDentalA.LockNote(sender, (Procedure)parameters[0], (FormProcEdit)parameters[1]);
							Patient pat = Patients.GetPat(FormOpenDental.CurPatNum);
							Computers.RefreshCache();
             }
          return true;
        // Same sequence as the previous case, but releases the procedure lock instead of taking
        // it.
        case "ContrChart.gridProg_CellDoubleClick_proc2":
          if (AnesthPrefs.ProcNoteLock()) {
              ProcList = Procedures.Refresh(FormOpenDental.CurPatNum);
              FormOpenDentalA.ReleaseProcLock(sender, (Procedure)parameters[0]);
              Patient pat = Patients.GetPat(FormOpenDental.CurPatNum);
              Computers.RefreshCache();
          }
          return true;
        case "ContrChart.pd2_PrintPage_middle":
					FormOpenDentalA.EditPageHeader((Patient)parameters[0], (PrintPageEventArgs)parameters[1],
						(Graphics)parameters[2], (string[])parameters[3]);
					return true;
        // Closing the edit window with OK releases the lock on the edited procedure when
        // ProcNoteLock is on.
        case "FormProcEdit.butOK_Click_end":
          if (AnesthPrefs.ProcNoteLock()){
              ProcList = Procedures.Refresh(FormOpenDental.CurPatNum);
              FormOpenDentalA.ReleaseProcLock(sender, (Procedure)parameters[0]);
              Patient pat = Patients.GetPat(FormOpenDental.CurPatNum);
              Computers.RefreshCache();
          }
          return true;
        case "FormProcEdit.FillControlsOnStartup_end":
          FormProcEditA.FillControlsOnStartup_end((FormProcEdit)sender, (Procedure)parameters[0], (Procedure)parameters[1]);
					return true;
				case "FormProcEdit.SaveandClose_bottom":
					// The save-and-close hook is acknowledged with true, but no work is done.
					return true;

				case "FormLogOn.butOK_Click_end":
					FormOpenDentalA.SaveFirstUser();
					return true;
        case "FormOpenDental.FormOpenDental_Resize_end":
          if (AnesthPrefs.DynApptBookRefresh())
          {
            ContrApptA.RefreshModuleData((FormOpenDental)sender);
          }
          return true;
        case "FormOpenDental.Load_end":
					FormOpenDentalA formOpenDentalA = new FormOpenDentalA();
					FormOpenDentalA.Load_end((FormOpenDental)sender, FormOpenDental.CurPatNum);
					return true;

				case "FormOpenDental.OnPatient_Click_end":
					try {
						FormOpenDentalA.RefreshMenuItems((FormOpenDental)sender, FormOpenDental.CurPatNum);
					} catch { }
					return true;
				
        case "FormOpenDental.MenuItemZoom_bottom":
					// Resizes the anesthesia menu item to whatever ScaledSize computes from the
					// form and the menu passed as parameters[0].
					FormOpenDentalA.menuItemAnesthesia.Size = FormOpenDentalA.ScaledSize((FormOpenDental)sender,
																					(OpenDental.UI.MenuOD)parameters[0]);
					return true;
        case "menuItemZoom_Click_bottom":
          // Reads this machine's stored zoom; a value of 125 becomes zoomPercent 125 for
          // ScaleMenus, and Convert.ToInt32 throws on text that is not a whole number.
          String cmd = "SELECT Zoom FROM computerpref WHERE ComputerName = '" + SOut.String(Environment.MachineName) + "'";
          String zoomPref = DataCore.GetScalar(cmd);
          int zoomPercent = Convert.ToInt32(zoomPref);
          FormOpenDentalA.ScaleMenus((FormOpenDental)sender, zoomPercent);
          return true;
				

        #region TOOTH GRAPHIC
        case "FormProcEdit.butDelete_Click_end":

					if(AnesthPrefs.FixToothGrphc()) //ANESTHESIA FIX
					{
						// Procedures are reloaded before the deleted procedure's tooth graphic is
						// reverted.
						ProcList = Procedures.Refresh(FormOpenDental.CurPatNum);
						FormOpenDentalA.RevertMissingToothGraphic(sender, (Procedure)parameters[0]);
					}
					return true;
        #endregion
        #region NOTE SPLITTER - UPPER AND LOWER NOTES
        case "ContrChart.menuItemSetComplete_Click_procLoop":
          // Both set-complete paths split the notes first and then release the lock on
          // parameters[0], in that order. The menu path has no note box of its own, so a new
          // ODtextBox is stored in the static textNotes and passed in.
          if (AnesthPrefs.SplitNotes()) {
            ProcList = Procedures.Refresh(FormOpenDental.CurPatNum);

            Procedure procOld = new Procedure();
            textNotes = new ODtextBox();
            FormOpenDentalA.UpperLowerNoteFixFromMenu(sender, (Procedure)parameters[0], (Procedure)parameters[1], textNotes);
            FormOpenDentalA.ReleaseProcLock(sender, (Procedure)parameters[0]);
          }
          return true;
        case "FormProcEdit.butSetComplete_Click_end":
          if (AnesthPrefs.SplitNotes()) {
            ProcList = Procedures.Refresh(FormOpenDental.CurPatNum);
            Procedure procOld = new Procedure();
            FormOpenDentalA.UpperLowerNoteFixFromMenu(sender, (Procedure)parameters[0], (Procedure)parameters[1], (ODtextBox)parameters[2]);
            FormOpenDentalA.ReleaseProcLock(sender, (Procedure)parameters[0]);
          }
          return true;

        case "Procedures.SetCompleteInAppt_procLoop":
          if (AnesthPrefs.SplitNotes()) {
            ProcList = Procedures.Refresh(FormOpenDental.CurPatNum);
            // From the appointment path the sender is the Procedures object, and UpperLowerNoteFix
            // is used instead of the menu variant.
            FormOpenDentalA.UpperLowerNoteFix((Procedures)sender, (Procedure)parameters[0], (Procedure)parameters[1]);
            FormOpenDentalA.ReleaseProcLock(sender, (Procedure)parameters[0]);
          }
          return true;
        #endregion
      case "SheetPrinting.pd_PrintPage_drawFieldLoop":
          // Runs for each field drawn on a sheet; with FixPhoneOnRx on, the field and the current
          // patient number go to FixMissingPhoneNumOnRx.
          if(AnesthPrefs.FixPhoneOnRx()){
						FormOpenDentalA.FixMissingPhoneNumOnRx((SheetPrinting)sender, (SheetField)parameters[0], FormOpenDental.CurPatNum);
          }
          return true;

      }
      // Any hook name not listed above returns false.
      return false;
    }
		
		#region CODE NOT IN USE

		/// <summary>
		/// Left empty, so toolbar button clicks do nothing in this plugin.
		/// </summary>
		public override void LaunchToolbarButton(long patNum) {
		}
		#endregion
		#endregion


		public override void HookException(Exception e) {
			// Errors reported by the host are logged before the user sees a generic message
			// pointing them to support.
			Logging.LogException(e);
			MsgBox.Show(LanThis,"There was an error with the Anesthesia plugin. Please contact Contoso Plugins at 555-0100");
		}
	}
}
