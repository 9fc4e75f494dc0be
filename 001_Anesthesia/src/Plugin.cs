/*
 * Connects the anesthesia add-on to Open Dental as a plugin. Setting Host stores the main form and
 * runs the anesthesia database conversion, and the host then calls HookMethod and HookAddCode with
 * a hook name and a positional parameter array. HookAddCode routes each known hook to helpers in
 * FormOpenDentalA, ContrChartA and ContrApptA, and most cases run only when an AnesthPrefs flag is
 * on. Several cases reload the static ProcList for the current patient before the helper runs.
 * Static fields such as contrChart and textNotes are shared by all instances.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using CodeBase;
using Anesthesia;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.ComponentModel;
using wyDay.Controls;

namespace Anesthesia {
	/// <summary>A plugin that allows you to access a company's Anesthesia Data Management System through Open Dental.</summary>
	public class Plugin : OpenDentBusiness.PluginBase {
		private Form host;

		/// <summary>
		/// Passed to MsgBox.Show as the translation context for this plugin's messages.
		/// </summary>
		public static string LanThis = "AnesthesiaPlugin";
		public AnestheticData AnesthDataCur;
		public AnestheticRecord AnestheticRecordCur;
		public OpenDentBusiness.Patient PatCur;
		public string SourceDirectory;
		public string DestDirectory;
		public IContainer components;
		public long patNum;
		public wyDay.Controls.AutomaticUpdater automaticUpdater1;
		public static OpenDentBusiness.Procedure procCur;
		public static List<OpenDentBusiness.Procedure> ProcList;
		public static OpenDental.ODtextBox textNotes;
		public bool addEnhancedMenuItems;
		public bool addedMenuRemoved;
		public bool enhancedMenuItemsAdded;
		public OpenDental.FormOpenDental formOpenDental;
		public ContrChartA contrChartA;
		public static OpenDental.ContrChart contrChart;
		public static OpenDental.ContrChart contrChart2;
		public EventArgs e;
		public Graphics g;
		public bool runOnce;
		public static string text;

		public override Form Host {
			get {
				return host;
			}
			// Every assignment, not only the first, stores the form and then calls the conversion
			// step.
			set {
				host = value;
                ConvertAnesthDatabase.Begin();
			}
		}
		/// <summary>
		/// Acts only on the print-page hook, passing the patient, print event, Graphics and header
		/// lines from parameters 0 to 3 to EditPageHeader. It returns true for that name and false
		/// for any other.
		/// </summary>
		public override bool HookMethod(object sender, string hookName, params object[] parameters) {
			switch (hookName) {
				case "ContrChart.pd2_PrintPage_middle":
					//Code for creating Quick Print Header
					FormOpenDentalA.EditPageHeader((OpenDentBusiness.Patient)parameters[0],(PrintPageEventArgs)parameters[1],(Graphics)parameters[2],(string[])parameters[3]);
					return true;
				default:
					return false;
			}
		}

		/// <summary>
		/// Each case casts sender and parameters by position, so the host must pass them in the
		/// expected types and order or the cast throws. Every recognized name returns true, whether
		/// or not its preference let the helper run.
		/// </summary>
		public override bool HookAddCode(object sender, string hookName, params object[] parameters) {
			switch (hookName) {
				case "ContrAppt.contrApptPanel_SelectedApptChanged_patientchanged_end" :
                        //Code for refreshing menu items.
                        FormOpenDentalA.RefreshMenuItems((OpenDental.ContrAppt)sender,OpenDental.FormOpenDental.CurPatNum);
						return true;
				case "ContrChart.gridProg_MouseUp_end":
						if(AnesthPrefs.AddEnhancedMenuItems()) {
							contrChartA = new ContrChartA();
							contrChartA.AddEnhancedMenu((OpenDental.ContrChart)sender,(ContextMenu)parameters[0],(OpenDental.UI.ODGrid)parameters[1],(OpenDentBusiness.Patient)parameters[2]);
						}
						return true;
				case "ContrChart.ModuleSelected_end":
						contrChartA = new ContrChartA();
						object obj = new object();
						obj = sender;
						// The chart is kept in the static contrChart field, so all instances share
						// it.
						contrChart = (OpenDental.ContrChart)obj;
						// obj starts as the chart and is replaced by its ParentForm. Any exception
						// from that read is swallowed, and obj then keeps the chart.
						try {
							obj = contrChart.ParentForm;
						}
						catch {
							//really no code needed here.
						}
						// runOnce limits this setup to the first module selection handled by this
						// Plugin instance, even while the preference stays on.
						if(AnesthPrefs.DynChartRefresh() && !runOnce) {
							FormOpenDentalA fo = new FormOpenDentalA();
							contrChartA.ModuleSelected_end((OpenDental.FormOpenDental)obj,OpenDental.FormOpenDental.CurPatNum);
							runOnce = true;
						}
						return true;
				case "ContrChart.gridProg_CellDoubleClick_proc":
						if(AnesthPrefs.ProcNoteLock()) {
							// A double-click on a procedure locks its note in the FormProcEdit
							// passed as parameter 1. The _proc2 hook and the edit form's OK button
							// release that lock, and each step first reloads ProcList.
							ProcList = OpenDentBusiness.Procedures.Refresh(OpenDental.FormOpenDental.CurPatNum);		//required to fix the note bug.
							FormOpenDentalA.LockNote(sender,(OpenDentBusiness.Procedure)parameters[0],(OpenDental.FormProcEdit)parameters[1]);
							OpenDentBusiness.Patient pat = OpenDentBusiness.Patients.GetPat(OpenDental.FormOpenDental.CurPatNum);
							OpenDentBusiness.Computers.RefreshCache();
						}
						return true;
				case "ContrChart.gridProg_CellDoubleClick_proc2":
						//required to fix the note bug from TP's
						if(AnesthPrefs.ProcNoteLock()) {
							ProcList = OpenDentBusiness.Procedures.Refresh(OpenDental.FormOpenDental.CurPatNum);		//required to fix the note bug.
							FormOpenDentalA.ReleaseProcLock(sender,(OpenDentBusiness.Procedure)parameters[0]);
							OpenDentBusiness.Patient pat = OpenDentBusiness.Patients.GetPat(OpenDental.FormOpenDental.CurPatNum);
							OpenDentBusiness.Computers.RefreshCache();
						}
						return true;
				case "ContrChart.pd2_PrintPage_middle":
						//Code for creating Quick Print Header
						FormOpenDentalA.EditPageHeader((OpenDentBusiness.Patient)parameters[0],(PrintPageEventArgs)parameters[1],(Graphics)parameters[2],(string[])parameters[3]);
						return true;
				case "FormProcEdit.butOK_Click_end":
						//required to fix the note bug from TP's
						if(AnesthPrefs.ProcNoteLock()) {
							ProcList = OpenDentBusiness.Procedures.Refresh(OpenDental.FormOpenDental.CurPatNum);		//required to fix the note bug.
							FormOpenDentalA.ReleaseProcLock(sender,(OpenDentBusiness.Procedure)parameters[0]);
							OpenDentBusiness.Patient pat = OpenDentBusiness.Patients.GetPat(OpenDental.FormOpenDental.CurPatNum);
							OpenDentBusiness.Computers.RefreshCache();
						}
						return true;
                case "FormLogOn.butOK_Click_end":
                        //Code to save the name of the first user loggin in.
						FormOpenDentalA.SaveFirstUser();
						return true;
                case "FormOpenDental.FormOpenDental_Resize_end":
						// Resizing the main form reloads appointment module data only when the
						// DynApptBookRefresh preference is on.
						if(AnesthPrefs.DynApptBookRefresh()) {
							ContrApptA.RefreshModuleData((OpenDental.FormOpenDental)sender);
						}
						return true;
				case "FormOpenDental.Load_end":
                    FormOpenDentalA.Load_end((OpenDental.FormOpenDental)sender, OpenDental.FormOpenDental.CurPatNum);
						return true;
				case "FormOpenDental.OnPatient_Click_end":
						FormOpenDentalA.RefreshMenuItems((OpenDental.FormOpenDental)sender,OpenDental.FormOpenDental.CurPatNum);
						return true;

				case "FormProcEdit.butDelete_Click_end":
						if(AnesthPrefs.FixToothGrphc()) {
							// On delete, with the tooth-graphic preference on, the deleted
							// procedure in parameter 0 goes to RevertMissingToothGraphic after
							// ProcList is reloaded.
							ProcList = OpenDentBusiness.Procedures.Refresh(OpenDental.FormOpenDental.CurPatNum);
							FormOpenDentalA.RevertMissingToothGraphic(sender, (OpenDentBusiness.Procedure)parameters[0]);
						}
						return true;
				case "ContrChart.menuItemSetComplete_Click_procLoop":
						if(AnesthPrefs.SplitNotes()) {
							ProcList = OpenDentBusiness.Procedures.Refresh(OpenDental.FormOpenDental.CurPatNum);
							OpenDentBusiness.Procedure procCur = new OpenDentBusiness.Procedure();
							// This hook's parameters carry only the two procedures, so a new empty
							// ODtextBox is stored in textNotes and passed as the note box.
							textNotes = new OpenDental.ODtextBox();
							FormOpenDentalA.UpperLowerNoteFixFromMenu(sender,(OpenDentBusiness.Procedure)parameters[0],(OpenDentBusiness.Procedure)parameters[1],textNotes);
						}
						return true;
				case "FormProcEdit.butSetComplete_Click_end":
						if(AnesthPrefs.SplitNotes()) {
							ProcList = OpenDentBusiness.Procedures.Refresh(OpenDental.FormOpenDental.CurPatNum);
							OpenDentBusiness.Procedure procCur = new OpenDentBusiness.Procedure();
							textNotes = new OpenDental.ODtextBox();
							// Here the edit form passes its own note box as parameter 2. After the
							// helper runs, the procedure's lock is released, as in the OK-button
							// case.
							FormOpenDentalA.UpperLowerNoteFixFromMenu(sender,(OpenDentBusiness.Procedure)parameters[0],(OpenDentBusiness.Procedure)parameters[1],(OpenDental.ODtextBox)parameters[2]);
							FormOpenDentalA.ReleaseProcLock(sender,(OpenDentBusiness.Procedure)parameters[0]);
						}
						return true;

				case "Procedures.SetCompleteInAppt_procLoop":
						if(AnesthPrefs.SplitNotes()) {
							ProcList = OpenDentBusiness.Procedures.Refresh(OpenDental.FormOpenDental.CurPatNum);
							FormOpenDentalA.UpperLowerNoteFix((OpenDentBusiness.Procedures)sender,(OpenDentBusiness.Procedure)parameters[0],(OpenDentBusiness.Procedure)parameters[1]);
						}
						return true;
				case "SheetPrinting.pd_PrintPage_drawFieldLoop":
						if(AnesthPrefs.FixPhoneOnRx()) {
							// Runs once for each sheet field drawn, parameter 0, together with the
							// current patient number.
							FormOpenDentalA.FixMissingPhoneNumOnRx((OpenDentBusiness.SheetPrinting)sender,(OpenDentBusiness.SheetField)parameters[0], OpenDental.FormOpenDental.CurPatNum);
						}
						return true;
                
				default:
					return false;
			}
		}

		///<summary>Runs when a plugin formbutton is clicked.</summary>
		public override void LaunchToolbarButton(long patNum) {
		}


		public override void HookException(Exception e) {
			// Errors from the plugin are logged first and then shown in a message box with LanThis
			// as the translation context.
			Logging.LogException(e);
			OpenDental.MsgBox.Show((object)LanThis,"There was an error with the Anesthesia plugin. Please contact Sample Vendor at 555-0100");
		}
    }

    static class Program {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
		static void Main() {
            // Sets WinForms rendering defaults and returns without opening a form.
            Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);
		}
	}
}
