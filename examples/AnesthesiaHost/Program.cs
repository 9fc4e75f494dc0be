// Example host for the Anesthesia plug-in: does the dental program's part and no more. It shows the
// stand-in's main form, creates the plug-in, sets its Host and calls its hooks at the points their
// names give (log on, pick a patient and open the chart, right-click or double-click a procedure,
// edit, complete, delete and save it, print, resize, zoom). The database comes from the UPTEST_DB_*
// environment variables (see DataCore).
using System;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;
using Anesthesia;
using OpenDental;
using OpenDentBusiness;

static class Program {
	/// <summary>
	/// The plug-in, main form and chart are set once in Main and shared by every menu and event
	/// handler.
	/// </summary>
	static Plugin plugin;
	static FormOpenDental form;
	static ControlChart chart;

	/// <summary>
	/// Every hook goes through here, so an exception thrown by the plug-in is passed to
	/// HookException instead of escaping into the Windows Forms event handler.
	/// </summary>
	static void Hook(object sender, string hookName, params object[] parameters) {
		try { plugin.HookAddCode(sender, hookName, parameters); }
		catch (Exception e) { plugin.HookException(e); }
	}

	static ToolStripMenuItem Item(string text, Action click) => new ToolStripMenuItem(text, null, (s, e) => click());

	static void AddMenu(string text, params ToolStripItem[] items) {
		ToolStripMenuItem menu = new ToolStripMenuItem(text);
		menu.DropDownItems.AddRange(items);
		form.menuStripOD1.Items.Add(menu);
	}

	[STAThread]
	static void Main() {
		Application.EnableVisualStyles();
		form = new FormOpenDental();
		chart = form.ControlChart;
		plugin = new Plugin();
		// Host is set before any hook runs; FormOpenDental.Load_end fires later, when Run shows
		// the form.
		plugin.Host = form;
		AddMenu("Log On", DataCore.GetTable("SELECT UserNum,UserName,EmployeeNum,Permissions FROM userod").Rows.Cast<DataRow>()
			.Select(r => Item(r["UserName"].ToString(), () => {
				// Builds the user from the columns in the order of the SELECT (r[0]..r[3]), then
				// fires the log-on hook.
				Security.CurUser = new Userod { UserNum = Convert.ToInt64(r[0]), UserName = r[1].ToString(), EmployeeNum = Convert.ToInt64(r[2]), Permissions = r[3].ToString() };
				form.Text = "Dental practice (stand-in) - " + Security.CurUser.UserName;
				Hook(form, "FormLogOn.butOK_Click_end");
			})).ToArray());
		AddMenu("Patient", DataCore.GetTable("SELECT PatNum,FName,LName FROM patient").Rows.Cast<DataRow>()
			.Select(r => Item(r[1] + " " + r[2], () => SelectPatient(Convert.ToInt64(r[0])))).ToArray());
		AddMenu("Zoom", new[] { 100, 125, 150 }.Select(z => Item(z + "%", () => Zoom(z))).ToArray());
		AddMenu("Print", Item("Chart", PrintChart), Item("Prescription", PrintRx));
		AddMenu("Appointment", Item("Set Complete", SetCompleteInAppt));
		// The right-click menu items are found by position: 0 edits, 1 sets complete and 2 prints,
		// so the menu needs at least three items.
		chart.menuProgRight.MenuItems[0].Click += (s, e) => EditSelectedProc();
		chart.menuProgRight.MenuItems[1].Click += (s, e) => SetCompleteFromMenu();
		chart.menuProgRight.MenuItems[2].Click += (s, e) => PrintChart();
		chart.gridProg.DoubleClick += (s, e) => EditSelectedProc();
		chart.gridProg.MouseUp += (s, e) => {
			// Acts only on the right button with a patient chosen. The hook runs before the menu
			// is shown, so the plug-in can change the menu first.
			if (e.Button != MouseButtons.Right || FormOpenDental.CurPatNum == 0) return;
			Hook(chart, "ContrChart.gridProg_MouseUp_end", chart.menuProgRight, chart.gridProg, Patients.GetPat(FormOpenDental.CurPatNum));
			chart.menuProgRight.Show(chart.gridProg, e.Location);
		};
		form.Load += (s, e) => {
			Hook(form, "FormOpenDental.Load_end");
			// The resize handler is attached inside Load, so no resize hook reaches the plug-in
			// before Load_end.
			form.Resize += (s2, e2) => Hook(form, "FormOpenDental.FormOpenDental_Resize_end");
		};
		Application.Run(form);
	}

	static void SelectPatient(long patNum) {
		// The patient number is set before the hooks so they see the new patient, and the chart
		// hook runs after ModuleSelected has refilled the chart.
		FormOpenDental.CurPatNum = patNum;
		Hook(form, "FormOpenDental.OnPatient_Click_end");
		chart.ModuleSelected(patNum);
		Hook(chart, "ContrChart.ModuleSelected_end");
	}

	static Procedure[] SelectedProcs() => chart.gridProg.SelectedIndices
		.Select(i => Procedures.GetOneProc(Convert.ToInt64(((DataRow)chart.gridProg.ListGridRows[i].Tag)["ProcNum"]), true)).ToArray();

	static void EditSelectedProc() {
		Procedure proc = SelectedProcs().FirstOrDefault();
		if (proc == null) return;
		// procOld is copied before any change, so Update and the hooks can compare old and new
		// values.
		Procedure procOld = proc.Copy();
		FormProcEdit formP = new FormProcEdit(proc);
		formP.Load += (s, e) => Hook(formP, "FormProcEdit.FillControlsOnStartup_end", proc, procOld);
		// OK copies the note, saves, fires the two hooks in this order and then closes the form.
		formP.butOK.Click += (s, e) => {
			proc.Note = formP.textNotes.Text;
			Procedures.Update(proc, procOld);
			Hook(formP, "FormProcEdit.SaveandClose_bottom", proc);
			Hook(formP, "FormProcEdit.butOK_Click_end", proc);
			formP.DialogResult = DialogResult.OK;
		};
		formP.butSetComplete.Click += (s, e) => {
			proc.ProcStatus = ProcStat.C;
			Hook(formP, "FormProcEdit.butSetComplete_Click_end", proc, procOld, formP.textNotes);
		};
		formP.butDelete.Click += (s, e) => {
			DataCore.NonQ("DELETE FROM procedurelog WHERE ProcNum=@p0", proc.ProcNum);
			Hook(formP, "FormProcEdit.butDelete_Click_end", proc);
			formP.DialogResult = DialogResult.OK;
		};
		Hook(chart, "ContrChart.gridProg_CellDoubleClick_proc", proc, formP);
		// The plug-in may dispose formP during the hook above. The dialog is then skipped, but the
		// second hook and the chart refresh still run.
		if (!formP.IsDisposed) formP.ShowDialog();
		Hook(chart, "ContrChart.gridProg_CellDoubleClick_proc2", proc);
		chart.ModuleSelected(FormOpenDental.CurPatNum);
	}

	static void SetCompleteFromMenu() {
		foreach (Procedure proc in SelectedProcs()) {
			Procedure procOld = proc.Copy();
			proc.ProcStatus = ProcStat.C;
			// The hook runs before Update, so any change the plug-in makes to proc is saved with
			// it.
			Hook(chart, "ContrChart.menuItemSetComplete_Click_procLoop", proc, procOld);
			Procedures.Update(proc, procOld);
		}
		chart.ModuleSelected(FormOpenDental.CurPatNum);
	}

	static void SetCompleteInAppt() {
		// Only the current patient's treatment-planned procedures are completed.
		foreach (Procedure proc in Procedures.Refresh(FormOpenDental.CurPatNum).Where(p => p.ProcStatus == ProcStat.TP)) {
			Procedure procOld = proc.Copy();
			proc.ProcStatus = ProcStat.C;
			Hook(new Procedures(), "Procedures.SetCompleteInAppt_procLoop", proc, procOld);
			Procedures.Update(proc, procOld);
		}
		chart.ModuleSelected(FormOpenDental.CurPatNum);
	}

	static void Zoom(int zoom) {
		// Adds this computer's computerpref row if there is none, then writes the zoom. The count
		// is compared as the string "0".
		if (DataCore.GetScalar("SELECT COUNT(*) FROM computerpref WHERE ComputerName=@p0", Environment.MachineName) == "0") {
			DataCore.NonQ("INSERT INTO computerpref (ComputerName) VALUES (@p0)", Environment.MachineName);
		}
		DataCore.NonQ("UPDATE computerpref SET Zoom=@p0 WHERE ComputerName=@p1", zoom, Environment.MachineName);
		// For example, a zoom of 125 gives a factor of 1.25.
		form.LayoutManager.ZoomFactor = zoom / 100f;
		Hook(form, "FormOpenDental.MenuItemZoom_bottom", form.menuMain);
		Hook(form, "menuItemZoom_Click_bottom");
	}

	///<summary>Prints one page on the default printer.</summary>
	static void Print(PrintPageEventHandler printPage) {
		PrintDocument doc = new PrintDocument();
		doc.PrintPage += printPage;
		doc.Print();
	}

	static void PrintChart() {
		Patient pat = Patients.GetPat(FormOpenDental.CurPatNum);
		if (pat == null) return;
		Print((s, e) => {
			string[] text = { "Chart Progress Notes - " + pat.FName + " " + pat.LName };
			// The heading goes in a one-element array so the plug-in can replace text[0] before it
			// is drawn.
			try { plugin.HookMethod(chart, "ControlChart.pd2_PrintPage_middle", pat, e, e.Graphics, text); }
			catch (Exception ex) { plugin.HookException(ex); }
			// Each grid row becomes one line, with its cells joined by two spaces.
			string lines = string.Join("\r\n", chart.gridProg.ListGridRows.Select(r => string.Join("  ", r.Cells)));
			e.Graphics.DrawString(text[0] + "\r\n\r\n" + lines, form.Font, Brushes.Black, 60, 60);
		});
	}

	static void PrintRx() {
		Patient pat = Patients.GetPat(FormOpenDental.CurPatNum);
		if (pat == null) return;
		SheetPrinting sheet = new SheetPrinting();
		sheet.Fields.Add(new SheetField { FieldName = "pat.nameFL", FieldValue = pat.FName + " " + pat.LName });
		sheet.Fields.Add(new SheetField { FieldName = "pat.HmPhone", FieldValue = pat.HmPhone });
		Print((s, e) => {
			int y = 60;
			foreach (SheetField field in sheet.Fields) {
				// The hook runs for each field before it is drawn, so the plug-in can change
				// FieldValue. y grows by 20 before every draw, so the first field is drawn at y =
				// 80.
				Hook(sheet, "SheetPrinting.pd_PrintPage_drawFieldLoop", field);
				e.Graphics.DrawString(field.FieldName + ": " + field.FieldValue, form.Font, Brushes.Black, 60, y += 20);
			}
		});
	}
}
