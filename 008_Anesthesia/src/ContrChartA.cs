/*
 * Adds a timed reload of the chart module and a "Set Procedure Status" submenu to the
 * progress-notes context menu. ModuleSelected_end records the main form and starts the timer, and
 * the static Tick handler finds the chart control on that form and reloads it for the current
 * patient. AddEnhancedMenu wires the five status items to their click handlers, then inserts or
 * removes the submenu according to AnesthPrefs. Each handler rewrites the status of every selected
 * grid row through Procedures.Update and then reloads the chart. Much of the state is static and
 * shared by every instance: the started flag, the menu-added flags and the sender form.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;
using Anesthesia;
using DataConnectionBase;
using OpenDental;
using OpenDental.Thinfinity;
using OpenDental.UI;
using OpenDentBusiness;

namespace Anesthesia {
    public class ContrChartA : UserControl {
        public long procNum;
        public Procedure procCur;
        public Procedure ProcCur;
        public Procedure procOld;
        public EventHandler ClickHandler;
        public static ControlChart contrChart;
        public static Patient patCur;
        public Patient PatCur;
        public static long patNum;
        public bool InitializedOnStartup;
        public ValidDate textDate;
        /// <summary>
        /// Static, so once the submenu is inserted no other instance inserts it again until the
        /// removal branch resets it.
        /// </summary>
        public static bool enhancedMenuItemsAdded = false;
        public bool addEnhancedMenuItems;
        public static bool addedMenuRemoved = false;
        public MenuItem menuItemDelete;
        public ContextMenu menuSetProcedureStatus;
        public ContextMenu menuProgRight;
        public MenuItem menuItemSetProcedureStatus;
        public MenuItem menuItemEditSelected;
        public MenuItem menuItemGroupSelected;
        public MenuItem menuItemPrintProg;
        public MenuItem menuItemPrintDay;
        public MenuItem menuItemLabFeeDetach;
        public MenuItem menuItemLabFee;
        public MenuItem menuItemSetComplete;
        public static FormOpenDental formOpenDental;
        /// <summary>
        /// Set by ModuleSelected_end once it sees a nonzero interval and a patient, and timer_Tick
        /// does nothing until then.
        /// </summary>
        public static bool timerStarted = false;
        public static OpenDental.ControlChart ContrChart;
        /// <summary>
        /// Passed as the EventArgs to every status handler by the lambdas in AddEnhancedMenu, in
        /// place of the click's own arguments.
        /// </summary>
        public static EventArgs e;
        public MenuItem menuItemECProvider;
        public MenuItem menuItemEOProvider;
        public MenuItem menuItemReferredOut;
        public MenuItem menuItemCondition;
        public MenuItem menuItemTreatmentPlanned;
        public static ControlChart contrChartA;
        /// <summary>
        /// This is the form whose Controls timer_Tick searches, and it is reassigned on every
        /// ModuleSelected_end call.
        /// </summary>
        public static FormOpenDental formOpenDentalSender;
        /// <summary>
        /// Created in InitializeComponent, with its Tick wired to the static timer_Tick.
        /// </summary>
        public System.Windows.Forms.Timer timer;
        private System.ComponentModel.IContainer components = null;

        public ContrChartA() {
            InitializeComponent();
        }

        public void ContrChartA_Load(object sender, EventArgs e) {
        }

        /// <summary>
        /// The Timer property allows us to refresh the dynamic chart every X seconds. The time interval between refreshes is determined 
        /// by the chart name in the refresh interval column in Manage->Dynamic Chart. It's also where we determine whether we want
        /// the refresh interval to occur in the first place. 0 is OFF, all positive values are on.
        /// </summary>
        public static void timer_Tick(object sender, EventArgs e) {
            // Read on each tick, so the reload follows whichever patient is current at that moment
            // rather than the one seen when the timer started.
            patNum = OpenDental.FormOpenDental.PatNumCur;

            // Both the started flag and the preference must hold, so turning the preference off
            // silences ticks without stopping the timer.
            if (timerStarted && AnesthPrefs.DynChartRefresh()) {
                try {
                    // Only direct children of the form are searched, and every child named
                    // "ControlChart" is cast and reloaded. Any exception, such as a failed cast or
                    // an unset form, is swallowed so that a tick never interrupts the UI.
                    foreach (Control control in formOpenDentalSender.Controls) {
                        if (control.Name == "ControlChart") {
                            ContrChart = (ControlChart)control;
                            ContrChart.ModuleSelected(patNum, false);
                        }
                    }
                }
                catch {
                    //Nothing to see here
                }
            }
        }

        public void ModuleSelected_end(FormOpenDental sender, long patNum) {
            formOpenDentalSender = sender;
            int interval = Convert.ToInt32(AnesthPrefs.GetDynChartRefreshInterval());
            // With an interval of 0 or no patient the timer is left as it is, so a timer that is
            // already running keeps running.
            if (interval != 0 && patNum > 0)/*if we set the interval to 0, refresh goes off. e.g. DischargeNote interval = 0 */{
                //start timer
                timer.Enabled = true;//Enables or disables the timer object; all timer objects start off disabled in the designer.
                // For example, an interval of 30 gives 30000 ms between ticks, and the value is
                // reapplied on every call even while the timer runs.
                timer.Interval = 1000 * interval;//determines the time interval to between "setting off the timer". In seconds. 
                // Because the flag is static, Start is called only the first time across all
                // instances.
                if (!timerStarted) {
                    timer.Start();//This starts the designer's timer object, which has the Tick() method attached to it in the designer.
                }
                timerStarted = true;
            }
        }

        public void AddEnhancedMenu(ControlChart sender, ContextMenu MenuProgRight, OpenDental.UI.GridOld gridProg, Patient PatCur) {
            int interval = Convert.ToInt32(AnesthPrefs.GetDynChartRefreshInterval());
            // Uses a fixed 100000 ms (100 s) until ModuleSelected_end applies the configured
            // value.
            timer.Interval = 100000;
            // Each lambda ignores the click's own arguments. It passes the chart, the static e,
            // the patient, the grid and the ProcCur field as it reads at click time.
            menuItemTreatmentPlanned.Click += (d, f) => menuItemTreatmentPlanned_Click(sender, e, PatCur, gridProg, ProcCur);
            menuItemECProvider.Click += (d, f) => menuItemECProvider_Click(sender, e, PatCur, gridProg, ProcCur);
            menuItemEOProvider.Click += (d, f) => menuItemEOProvider_Click(sender, e, PatCur, gridProg, ProcCur);
            menuItemReferredOut.Click += (d, f) => menuItemReferredOut_Click(sender, e, PatCur, gridProg, ProcCur);
            menuItemCondition.Click += (d, f) => menuItemCondition_Click(sender, e, PatCur, gridProg, ProcCur);

            // Each row's Tag is the DataRow behind it, with the key in its ProcNum column. After
            // the loop ProcCur holds the last selected row's procedure, and with no selection it
            // keeps its earlier value.
            for (int i = 0; i < gridProg.SelectedIndices.Length; i++) {
                var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                ProcCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
            }

            // The static flag stops the submenu from being inserted twice when the menu is
            // prepared again.
            if (AnesthPrefs.AddEnhancedMenuItems() && !enhancedMenuItemsAdded) {
                procOld = ProcCur;
                MenuItem settreatmentPlannedMenuItem = new MenuItem();
                MenuProgRight.MenuItems.AddRange(new MenuItem[] { settreatmentPlannedMenuItem });
                settreatmentPlannedMenuItem.Text = "Set Procedure Status";
                // Position 2 is the slot that the removal branch below deletes with RemoveAt(2),
                // so the two must stay in step.
                settreatmentPlannedMenuItem.Index = 2;
                settreatmentPlannedMenuItem.MenuItems.AddRange(new MenuItem[] { menuItemTreatmentPlanned, menuItemECProvider, menuItemEOProvider, menuItemReferredOut, menuItemCondition });
                enhancedMenuItemsAdded = true;
                menuItemTreatmentPlanned.Text = "Treatment Planned";
                menuItemECProvider.Text = "Existing, Current Provider";
                menuItemEOProvider.Text = "Existing, Other Provider";
                menuItemReferredOut.Text = "Referred Out";
                menuItemCondition.Text = "Condition";
            }
            // Runs when the preference has been turned off after insertion. The flag returns to
            // false only once RemoveAt succeeds, so if RemoveAt throws the flag stays true and
            // removal is tried again on the next call.
            if (!AnesthPrefs.AddEnhancedMenuItems() && enhancedMenuItemsAdded) {
                addedMenuRemoved = true;
                enhancedMenuItemsAdded = true;
                try {
                    MenuProgRight.MenuItems.RemoveAt(2);
                    enhancedMenuItemsAdded = false;
                    // Reloads through the static contrChartA field rather than the sender, and any
                    // exception here is swallowed.
                    contrChartA.ModuleSelected(PatCur.PatNum, false);
                }
                catch {
                    //Nothing to see here
                }
            }
        }


        public static void GetClickedProcNums(ControlChart sender, Object procNum) {
            string clickedProcNums = procNum.ToString();

        }

        /// <summary>
        /// Sets every selected procedure to treatment planned. The inner while walks all selected
        /// rows, so the outer for body runs once and the chart reloads once after all updates. With
        /// no selection there is no update and no reload.
        /// </summary>
        public void menuItemTreatmentPlanned_Click(object sender, System.EventArgs e, Patient PatCur, OpenDental.UI.GridOld gridProg, Procedure ProcCur) {
            for (int i = 0; i < gridProg.SelectedIndices.Length; i++) {
                ControlChart con = new ControlChart();
                con = (ControlChart)sender;
                if (gridProg.SelectedIndices.Length == 1) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.TP;

                    Procedures.Update(procCur, procOld);
                }
                while (i < gridProg.SelectedIndices.Length) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.TP;

                    //Removes the tooth initial (e.g. missing tooth graphic) recorded for the procedure's tooth.
                    RevertMissingToothGraphic(sender, procCur);

                    Procedures.Update(procCur, procOld);
                    i++;
                }
                // The sender is the ControlChart captured in AddEnhancedMenu. This handler reloads
                // with true, as the EC and EO handlers do, while Referred Out and Condition pass
                // false.
                con.ModuleSelected(PatCur.PatNum, true);
            }//end of for loop.
        }

        //Deletes the missing tooth graphic of the procedure's tooth.
        public static void RevertMissingToothGraphic(object sender, Procedure procCur) {
            try {
                // Removes only the missing-tooth mark for this patient and tooth. Failures are
                // swallowed, so the status change still goes ahead.
                string command = "DELETE FROM toothinitial WHERE PatNum = '" + SOut.Long(procCur.PatNum) + "' AND ToothNum = '" + SOut.String(procCur.ToothNum) + "' AND InitialType = @p0";
                // @p0 is bound to the integer value of ToothInitialType.Missing, so any other
                // initial type on that tooth is kept.
                DataCore.NonQ(command, (int)ToothInitialType.Missing);
            }
            catch {
                //Nothing to see here
            }
        }

        /// <summary>
        /// Marks each selected procedure as existing with the current provider. In the multi-row
        /// loop, after each update, a procedure whose code paints as an extraction has its tooth
        /// recorded as missing, the reverse of the treatment-planned handler.
        /// </summary>
        public void menuItemECProvider_Click(object sender, System.EventArgs e, Patient PatCur, OpenDental.UI.GridOld gridProg, Procedure ProcCur) {
            for (int i = 0; i < gridProg.SelectedIndices.Length; i++) {
                if (gridProg.SelectedIndices.Length == 1) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.EC;
                    Procedures.Update(procCur, procOld);
                }
                while (i < gridProg.SelectedIndices.Length) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.EC;
                    Procedures.Update(procCur, procOld);

                    if (ProcedureCodes.GetProcCode(procCur.CodeNum).PaintType == ToothPaintingType.Extraction) {
                        ToothInitials.SetValue(procCur.PatNum, procCur.ToothNum, ToothInitialType.Missing);
                    }
                    i++;
                }
                var con = new ControlChart();
                con = (ControlChart)sender;
                con.ModuleSelected(PatCur.PatNum, true);
            }//end of for loop.
        }

        /// <summary>
        /// Works like the EC handler but sets status EO, and here the missing-tooth mark is written
        /// before Procedures.Update rather than after.
        /// </summary>
        public void menuItemEOProvider_Click(object sender, System.EventArgs e, Patient PatCur, OpenDental.UI.GridOld gridProg, Procedure ProcCur) {
            for (int i = 0; i < gridProg.SelectedIndices.Length; i++) {
                if (gridProg.SelectedIndices.Length == 1) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.EO;
                    Procedures.Update(procCur, procOld);
                }
                while (i < gridProg.SelectedIndices.Length) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.EO;

                    if (ProcedureCodes.GetProcCode(procCur.CodeNum).PaintType == ToothPaintingType.Extraction) {
                        ToothInitials.SetValue(procCur.PatNum, procCur.ToothNum, ToothInitialType.Missing);
                    }

                    Procedures.Update(procCur, procOld);
                    i++;
                }

                var con = new ControlChart();
                con = (ControlChart)sender;
                con.ModuleSelected(PatCur.PatNum, true);
            }//end of for loop.
        }

        /// <summary>
        /// Sets each selected procedure to referred out without touching tooth initials, then
        /// reloads the chart with false.
        /// </summary>
        public void menuItemReferredOut_Click(object sender, System.EventArgs e, Patient PatCur, OpenDental.UI.GridOld gridProg, Procedure ProcCur) {
            for (int i = 0; i < gridProg.SelectedIndices.Length; i++) {
                if (gridProg.SelectedIndices.Length == 1) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.R;
                    Procedures.Update(procCur, procOld);
                }
                while (i < gridProg.SelectedIndices.Length) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.R;

                    Procedures.Update(procCur, procOld);
                    i++;
                }

                var con = new ControlChart();
                con = (ControlChart)sender;
                con.ModuleSelected(PatCur.PatNum, false);
            }//end of for loop.
        }

        /// <summary>
        /// Sets each selected procedure to condition without touching tooth initials, then reloads
        /// the chart with false.
        /// </summary>
        public void menuItemCondition_Click(object sender, System.EventArgs e, Patient PatCur, OpenDental.UI.GridOld gridProg, Procedure ProcCur) {
            for (int i = 0; i < gridProg.SelectedIndices.Length; i++) {
                if (gridProg.SelectedIndices.Length == 1) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.Cn;
                    Procedures.Update(procCur, procOld);
                }
                while (i < gridProg.SelectedIndices.Length) {
                    var selectedRow = (DataRow)gridProg.ListGridRows[gridProg.SelectedIndices[i]].Tag;
                    procCur = Procedures.GetOneProc(SIn.Long(selectedRow["ProcNum"].ToString(), true), true);
                    procOld = procCur.Copy();
                    procCur.ProcStatus = ProcStat.Cn;

                    Procedures.Update(procCur, procOld);
                    i++;
                }

                var con = new ControlChart();
                con = (ControlChart)sender;
                con.ModuleSelected(PatCur.PatNum, false);
            }//end of for loop.
        }

        /// <summary>
        /// Disposing the container releases the timer it owns together with this control.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the five status items with no parent (Index -1) and blank text, and
        /// AddEnhancedMenu later gives them text and a parent menu. The Tick is wired to a static
        /// handler, so it does not depend on which instance owns the timer.
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.menuItemTreatmentPlanned = new System.Windows.Forms.MenuItem();
            this.menuItemECProvider = new System.Windows.Forms.MenuItem();
            this.menuItemEOProvider = new System.Windows.Forms.MenuItem();
            this.menuItemReferredOut = new System.Windows.Forms.MenuItem();
            this.menuItemCondition = new System.Windows.Forms.MenuItem();
            this.timer = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // menuItemTreatmentPlanned
            // 
            this.menuItemTreatmentPlanned.Index = -1;
            this.menuItemTreatmentPlanned.Text = "";
            // 
            // menuItemECProvider
            // 
            this.menuItemECProvider.Index = -1;
            this.menuItemECProvider.Text = "";
            // 
            // menuItemEOProvider
            // 
            this.menuItemEOProvider.Index = -1;
            this.menuItemEOProvider.Text = "";
            // 
            // menuItemReferredOut
            // 
            this.menuItemReferredOut.Index = -1;
            this.menuItemReferredOut.Text = "";
            // 
            // menuItemCondition
            // 
            this.menuItemCondition.Index = -1;
            this.menuItemCondition.Text = "";
            // 
            // timer
            // 
            this.timer.Tick += new System.EventHandler(ContrChartA.timer_Tick);
            // 
            // ContrChartA
            // 
            this.Name = "ContrChartA";
            this.ResumeLayout(false);
        }

    }
}
