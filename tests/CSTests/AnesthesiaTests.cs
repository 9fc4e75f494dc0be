using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using Anesthesia;
using OpenDental;
using OpenDentBusiness;
using Xunit;

namespace CSTests {
	///<summary>The Anesthesia plug-in through its hooks, on the stand-in host and MariaDB database uptest_dental
	///(server and user from the UPTEST_DB_* variables). Run under xvfb-run: the hooks open forms.</summary>
	public class AnesthesiaTests {
		static readonly string Root = FindRoot();
		static readonly FormOpenDental Form;
		static bool loaded;

		static string FindRoot() {
			string dir = AppContext.BaseDirectory;
			while (!File.Exists(Path.Combine(dir, "stubs", "dental-host", "host-schema.sql"))) dir = Path.GetDirectoryName(dir);
			return dir;
		}

		static string Env(string name) => Environment.GetEnvironmentVariable("UPTEST_DB_" + name);

		static AnesthesiaTests() {
			DataCore.ConnectionString = $"Server={Env("HOST")};Port={Env("PORT")};Database=uptest_dental;Uid={Env("USER")};Pwd={Env("PASSWORD")};TreatTinyAsBoolean=false;SslMode=None";
			Form = new FormOpenDental();
		}

		static void RunScript(string path) {
			string script = string.Join("\n", File.ReadAllLines(Path.Combine(Root, path)).Where(l => !l.StartsWith("--")));
			foreach (string command in script.Split(';').Where(c => c.Trim() != "")) DataCore.NonQ(command);
		}

		///<summary>Empty database with the host's and the plug-in's base tables and the example's demo data;
		///optionally converted (Host set) and the main form loaded (Load_end).</summary>
		static Plugin Reset(bool convert = true) {
			string tables = string.Join(",", DataCore.GetTable("SHOW TABLES").Rows.Cast<DataRow>().Select(r => "`" + r[0] + "`"));
			if (tables != "") DataCore.NonQ("SET FOREIGN_KEY_CHECKS=0; DROP TABLE " + tables + "; SET FOREIGN_KEY_CHECKS=1");
			RunScript("stubs/dental-host/host-schema.sql");
			RunScript("008_Anesthesia/src/AnesthesiaBaseTables.sql");
			RunScript("examples/AnesthesiaHost/demo-data.sql");
			Plugin plugin = new Plugin();
			if (!convert) return plugin;
			plugin.Host = Form;
			if (!loaded) AnswerDialogs(f => f.Close(), () => plugin.HookAddCode(Form, "FormOpenDental.Load_end"));
			loaded = true;
			Security.CurUser = new Userod { UserNum = 1, UserName = "Admin", Permissions = "RxCreate" };
			FormOpenDental.CurPatNum = 1;
			return plugin;
		}

		static void Prefs(params string[] switchesOn) {
			AnesthPreference pref = new AnesthPreference();
			foreach (string s in switchesOn) typeof(AnesthPreference).GetField(s).SetValue(pref, true);
			AnesthPrefs.Save(pref);
		}

		///<summary>Runs the action; every modal window it opens is handed to answer (which closes it). Returns their types.</summary>
		static string AnswerDialogs(Action<Form> answer, Action action) {
			string seen = "";
			Timer timer = new Timer { Interval = 200 };
			timer.Tick += (s, e) => {
				foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToArray()) { seen += f.GetType().Name + ";"; answer(f); }
			};
			timer.Start();
			try { action(); } finally { timer.Dispose(); }
			return seen;
		}

		static string Scalar(string sql) => DataCore.GetScalar(sql);

		[Fact]
		public void Loading_ConvertsEmptyAndConvertedSchema() {
			Reset(false);
			new Plugin().Host = Form;
			Assert.Equal(typeof(Plugin).Assembly.GetName().Version.ToString(), Scalar("SELECT ValueString FROM preference WHERE PrefName='AnesthPlugin_DataBaseVersion'"));
			Assert.Equal("Default", Scalar("SELECT LocationName FROM anesthlocation"));
			Assert.Equal("0", Scalar("SELECT COUNT(*) FROM anesthvsmdata"));//the last steps' tables exist
			Assert.Equal("0", Scalar("SELECT COUNT(*) FROM anesthmedsupplier"));
			new Plugin().Host = Form;
			Assert.Equal("longtext,longtext", Scalar("SELECT GROUP_CONCAT(DATA_TYPE) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA=DATABASE() AND COLUMN_NAME='HL7Message'"));
			Assert.Equal("1", Scalar("SELECT COUNT(*) FROM preference"));
			Assert.Equal("1", Scalar("SELECT COUNT(*) FROM anesthlocation"));
		}

		[Fact]
		public void LoadEnd_AddsMenuAndShowsLicenceRefusal() {
			Plugin plugin = Reset();
			FormOpenDental form = new FormOpenDental();
			string seen = AnswerDialogs(f => f.Close(), () => plugin.HookAddCode(form, "FormOpenDental.Load_end"));
			Assert.Contains("FormLicensingReminder", seen);
			ToolStripMenuItem menu = (ToolStripMenuItem)form.menuStripOD1.Items.Find("Anesthesia", true).Single();
			Assert.Equal("&Anesthesia", menu.Text);
			string[] items = menu.DropDownItems.OfType<ToolStripMenuItem>().Select(i => i.Text).ToArray();
			Assert.Equal(12, items.Length);
			Assert.Contains("Reactivate license for this computer...", items);
		}

		[Fact]
		public void AnestheticRecord_SavesDataAndCountShowsInMenu() {
			Plugin plugin = Reset();
			FormAnesthesia formA = new FormAnesthesia(Patients.GetPat(1), new AnestheticData());
			formA.FillRecords(AnestheticRecords.Insert(1));
			formA.textFields[0].Text = "70";
			formA.SaveData();
			Assert.Equal("70", Scalar("SELECT PatWgt FROM anestheticdata"));
			AnestheticRecords.Insert(1);
			plugin.HookAddCode(Form, "FormOpenDental.OnPatient_Click_end");
			Assert.Equal("Anesthetic Record - 2 saved records", FormOpenDentalA.menuItemAnestheticRecord.Text);
		}

		[Fact]
		public void TableForms_AddUpdateAndDeleteRows() {
			Reset();
			foreach (AnesthTableForm f in new AnesthTableForm[] { new FormAnesthLocations(), new FormAnesthProvLocations(),
				new FormAnesthMedSuppliers(), new FormAnesthMedsInventory(), new FormAnesthPrintGroupRx(null, null, null, Patients.GetPat(1), null) }) {
				f.Show();
				int before = f.Table.Rows.Count;
				f.textFields[0].Text = "1";//ProviderNum 1 is in the demo data
				f.AddRow();
				Assert.Equal(before + 1, f.Table.Rows.Count);
				f.list.Items[before].Selected = true;
				f.textFields[0].Text = "2";
				f.UpdateRow();
				Assert.Equal("2", f.Table.Rows[before][1].ToString());
				f.list.Items[before].Selected = true;
				f.DeleteRow();
				Assert.Equal(before, f.Table.Rows.Count);
				f.Close();
			}
		}

		[Fact]
		public void TableForms_DatabaseRefusalIsShownAndTheFormStaysOpen() {
			Reset();
			FormAnesthProvLocations f = new FormAnesthProvLocations();
			f.Show();
			f.textFields[0].Text = "99";//no such provider: the foreign key refuses the row
			f.textFields[1].Text = "1";
			Assert.Equal("MessageBoxForm;", AnswerDialogs(d => d.Close(), f.AddRow));
			Assert.Equal(0, f.Table.Rows.Count);
			f.textFields[0].Text = "1";
			f.AddRow();
			f.list.Items[0].Selected = true;
			f.textFields[0].Text = "";
			Assert.Equal("MessageBoxForm;", AnswerDialogs(d => d.Close(), f.UpdateRow));
			Assert.Equal("1", Scalar("SELECT ProviderNum FROM anesthprovider"));
			Assert.True(f.Visible);
			f.Close();
		}

		[Fact]
		public void GroupedRx_NeedsRxCreateAndPrintsTheGroup() {
			Reset();
			FormOpenDentalA formA = new FormOpenDentalA();
			Security.CurUser = new Userod { UserNum = 2 };
			Assert.Equal("", AnswerDialogs(f => f.Close(), () => formA.menuItemAnesthPrintGroupedRxs_Click(null, null)).Replace("MessageBoxForm;", ""));
			Security.CurUser = new Userod { UserNum = 1, Permissions = "RxCreate" };
			Assert.Contains("FormAnesthPrintGroupRx", AnswerDialogs(f => f.Close(), () => formA.menuItemAnesthPrintGroupedRxs_Click(null, null)));
			DataCore.NonQ("INSERT INTO anesthgrouprx (GroupRxName,Rx1,Rx2) VALUES ('Sedation','Triazolam 0.25mg','Ondansetron 4mg')");
			FormAnesthPrintGroupRx formG = new FormAnesthPrintGroupRx(formA, null, null, Patients.GetPat(1), null);
			formG.Show();
			formG.list.Items[0].Selected = true;
			Assert.Equal(new[] { "Triazolam 0.25mg", "Ondansetron 4mg" }, formG.Print(true).Skip(2).Take(2));
			formG.Close();
		}

		[Fact]
		public void VSMDashboard_QueriesTheMonitorAtItsAddress() {
			Reset();
			TcpListener monitor = new TcpListener(IPAddress.Loopback, 0);
			monitor.Start();
			int port = ((IPEndPoint)monitor.LocalEndpoint).Port;
			Task answer = Task.Run(() => {
				using (Socket s = monitor.AcceptSocket()) {
					s.Receive(new byte[4096]);
					s.Send(Encoding.ASCII.GetBytes("\x0bMSH|^~\\&|MON\rMSA|AA|1\r\x1c\r"));
				}
			});
			DataCore.NonQ("INSERT INTO anesthvsmdata (VSMName,IPAddress,Port,Location) VALUES ('Monitor 1','127.0.0.1',@p0,'OR 1')", port.ToString());
			FormVSMDashboard formV = new FormVSMDashboard("", 5, false);
			formV.Show();
			formV.list.Items[0].Selected = true;
			Assert.True(formV.Connect());
			answer.Wait(5000);
			monitor.Stop();
			Assert.Equal("1", Scalar("SELECT InUse FROM anesthvsmdata"));
			Assert.Equal("5", Scalar("SELECT AnestheticRecordNum FROM anesthvsmdata"));
			formV.list.Items[0].Selected = true;
			Assert.False(formV.Connect());//nothing listens there now
			formV.Close();
		}

		[Fact]
		public void Prefs_FormSavesTheSwitches() {
			Reset();
			FormAnesthPrefs formP = new FormAnesthPrefs(null);
			formP.checkSwitches[Array.IndexOf(AnesthPreference.Switches, "SplitNotes")].Checked = true;
			formP.numInterval.Value = 30;
			formP.SaveData(new AnesthPreference());
			Assert.True(AnesthPrefs.SplitNotes());
			Assert.False(AnesthPrefs.ProcNoteLock());
			Assert.Equal(30, AnesthPrefs.GetDynChartRefreshInterval());
		}

		[Fact]
		public void ProcNoteLock_LocksRefusesOtherUserAndReleases() {
			Plugin plugin = Reset();
			Prefs("ProcNoteLock");
			Procedure proc = Procedures.GetOneProc(1, true);
			plugin.HookAddCode(Form.ControlChart, "ContrChart.gridProg_CellDoubleClick_proc", proc, new FormProcEdit(proc));
			Assert.Equal("1", Scalar("SELECT LoggedInUser FROM anesthproclock WHERE ProcNum=1 AND IsLockedProc=1"));
			Security.CurUser = new Userod { UserNum = 2 };
			FormProcEdit formP2 = new FormProcEdit(proc);
			Assert.Contains("MessageBoxForm", AnswerDialogs(f => f.Close(),
				() => plugin.HookAddCode(Form.ControlChart, "ContrChart.gridProg_CellDoubleClick_proc", proc, formP2)));
			Assert.True(formP2.IsDisposed);
			plugin.HookAddCode(Form.ControlChart, "ContrChart.gridProg_CellDoubleClick_proc2", proc);//not the holder: lock stays
			Assert.Equal("1", Scalar("SELECT IsLockedProc FROM anesthproclock WHERE ProcNum=1"));
			Security.CurUser = new Userod { UserNum = 1 };
			ToothInitials.SetValue(1, proc.ToothNum, ToothInitialType.Hidden);
			plugin.HookAddCode(new FormProcEdit(proc), "FormProcEdit.butOK_Click_end", proc);
			Assert.Equal("0", Scalar("SELECT IsLockedProc FROM anesthproclock WHERE ProcNum=1"));
			Assert.Equal("1", Scalar("SELECT COUNT(*) FROM toothinitial"));//a TP procedure's release removes only a missing mark
			plugin.HookAddCode(Form.ControlChart, "ContrChart.gridProg_CellDoubleClick_proc", proc, new FormProcEdit(proc));
			plugin.HookAddCode(Form.ControlChart, "ContrChart.gridProg_CellDoubleClick_proc2", proc);
			Assert.Equal("0", Scalar("SELECT IsLockedProc FROM anesthproclock WHERE ProcNum=1"));
		}

		[Fact]
		public void SplitNotes_UpperAndLowerPartsOnComplete() {
			Plugin plugin = Reset();
			Prefs("SplitNotes");
			Procedure upper = Procedures.GetOneProc(1, true), lower = Procedures.GetOneProc(2, true);
			lower.ToothNum = "S";//a lower primary tooth, not a supernumerary upper one
			plugin.HookAddCode(Form.ControlChart, "ContrChart.menuItemSetComplete_Click_procLoop", upper, upper.Copy());
			Assert.Equal("Upper: N2O 30%", Scalar("SELECT Note FROM procedurelog WHERE ProcNum=1"));
			ODtextBox textNotes = new ODtextBox();
			plugin.HookAddCode(new FormProcEdit(lower), "FormProcEdit.butSetComplete_Click_end", lower, lower.Copy(), textNotes);
			Assert.Equal("Lower: N2O 40%", textNotes.Text);
			Procedure noTooth = Procedures.GetOneProc(1, true);
			noTooth.Note = noTooth.ToothNum = "";
			plugin.HookAddCode(new FormProcEdit(noTooth), "FormProcEdit.butSetComplete_Click_end", noTooth, noTooth.Copy(), textNotes);
			Assert.Equal("Upper: N2O 30%\n+-+\nLower: N2O 40%", textNotes.Text);
			Procedure inAppt = Procedures.GetOneProc(1, true);
			inAppt.Note = "";
			inAppt.ToothNum = "AS";
			plugin.HookAddCode(new Procedures(), "Procedures.SetCompleteInAppt_procLoop", inAppt, inAppt.Copy());
			Assert.Equal("Upper: N2O 30%", inAppt.Note);
			inAppt.Note = "";
			inAppt.ToothNum = "S";
			plugin.HookAddCode(new Procedures(), "Procedures.SetCompleteInAppt_procLoop", inAppt, inAppt.Copy());
			Assert.Equal("Lower: N2O 40%", inAppt.Note);
		}

		[Fact]
		public void LocalAnesthesiaButton_AddsTheNote() {
			Plugin plugin = Reset();
			Procedure proc = Procedures.GetOneProc(1, true);
			FormProcEdit formP = new FormProcEdit(proc);
			plugin.HookAddCode(formP, "FormProcEdit.FillControlsOnStartup_end", proc, proc.Copy());
			formP.Show();
			Button butLocal = (Button)formP.Controls.Find("butLocal", false).Single();
			AnswerDialogs(f => { ((FormAddNotes)f).localNote = "Lidocaine 2%"; f.DialogResult = DialogResult.OK; }, butLocal.PerformClick);
			formP.Close();
			Assert.Equal("Local Anesthesia: Lidocaine 2%\r\n\r\nUpper: N2O 30%\n+-+\nLower: N2O 40%", formP.textNotes.Text);
			Prefs("SplitNotes");
			proc.ToothNum = "";//no tooth: the whole default note
			formP = new FormProcEdit(proc);
			plugin.HookAddCode(formP, "FormProcEdit.FillControlsOnStartup_end", proc, proc.Copy());
			formP.Show();
			AnswerDialogs(f => { ((FormAddNotes)f).localNote = "Lidocaine 2%"; f.DialogResult = DialogResult.OK; }, ((Button)formP.Controls.Find("butLocal", false).Single()).PerformClick);
			formP.Close();
			Assert.Equal("Local Anesthesia: Lidocaine 2%\r\n\r\nUpper: N2O 30%\n+-+\nLower: N2O 40%", formP.textNotes.Text);
		}

		[Fact]
		public void SetProcedureStatusMenu_ChangesStatusAndToothMarks() {
			Plugin plugin = Reset();
			Prefs("AddEnhancedMenuItems", "FixToothGrphc");
			ControlChart chart = Form.ControlChart;
			chart.ModuleSelected(1);
			chart.gridProg.CreateControl();
			chart.gridProg.Items[2].Selected = true;//procedure 3, an extraction on tooth 30
			plugin.HookAddCode(chart, "ContrChart.gridProg_MouseUp_end", chart.menuProgRight, chart.gridProg, Patients.GetPat(1));
			MenuItem status = chart.menuProgRight.MenuItems.Cast<MenuItem>().Single(m => m.Text == "Set Procedure Status");
			MenuItem Item(string text) {//the chart refreshes after each change: select the row again
				chart.gridProg.Items[2].Selected = true;
				return status.MenuItems.Cast<MenuItem>().Single(m => m.Text == text);
			}
			Item("Existing, Current Provider").PerformClick();
			Assert.Equal(((int)ProcStat.EC).ToString(), Scalar("SELECT ProcStatus FROM procedurelog WHERE ProcNum=3"));
			Assert.Equal("30", Scalar("SELECT ToothNum FROM toothinitial WHERE PatNum=1"));
			Item("Treatment Planned").PerformClick();
			Assert.Equal("0", Scalar("SELECT COUNT(*) FROM toothinitial"));
			Item("Existing, Other Provider").PerformClick();
			Assert.Equal("30", Scalar("SELECT ToothNum FROM toothinitial WHERE PatNum=1"));
			foreach (string text in new[] { "Referred Out", "Condition" }) Item(text).PerformClick();
			Assert.Equal(((int)ProcStat.Cn).ToString(), Scalar("SELECT ProcStatus FROM procedurelog WHERE ProcNum=3"));
			plugin.HookAddCode(new FormProcEdit(new Procedure()), "FormProcEdit.butDelete_Click_end", Procedures.GetOneProc(3, true));
			Assert.Equal("0", Scalar("SELECT COUNT(*) FROM toothinitial"));
			ToothInitials.SetValue(1, "30", ToothInitialType.Hidden);
			ToothInitials.SetValue(1, "", ToothInitialType.Hidden);//a mark without a tooth, such as a drawing
			Item("Treatment Planned").PerformClick();//only a missing mark goes
			DataCore.NonQ("UPDATE procedurelog SET ToothNum='' WHERE ProcNum=3");
			Item("Treatment Planned").PerformClick();
			plugin.HookAddCode(new FormProcEdit(new Procedure()), "FormProcEdit.butDelete_Click_end", Procedures.GetOneProc(3, true));
			Assert.Equal("2", Scalar("SELECT COUNT(*) FROM toothinitial"));
		}

		[Fact]
		public void ChartRefresh_TimerReloadsTheChartOfTheCurrentPatient() {
			Plugin plugin = Reset();
			Prefs("DynChartRefresh");
			plugin.HookAddCode(Form.ControlChart, "ContrChart.ModuleSelected_end");
			Assert.True(plugin.runOnce && ContrChartA.timerStarted);
			FormOpenDental.CurPatNum = 2;
			ContrChartA.timer_Tick(null, EventArgs.Empty);
			Assert.Equal(2, Form.ControlChart.PatNum);
		}

		[Fact]
		public void Printing_PatientIdInHeaderAndWirelessPhoneOnRx() {
			Plugin plugin = Reset();
			Prefs("FixPhoneOnRx");
			string[] header = { "Chart Progress Notes" };
			plugin.HookMethod(Form.ControlChart, "ControlChart.pd2_PrintPage_middle", Patients.GetPat(1), null, null, header);
			Assert.Equal("Chart Progress Notes  Patient ID#:A-100", header[0]);
			FormOpenDental.CurPatNum = 2;//no home phone
			SheetField field = new SheetField { FieldName = "pat.HmPhone", FieldValue = "" };
			plugin.HookAddCode(new SheetPrinting(), "SheetPrinting.pd_PrintPage_drawFieldLoop", field);
			Assert.Equal("555-0288", field.FieldValue);
		}

		[Fact]
		public void Zoom_ScalesTheMenu() {
			Plugin plugin = Reset();
			DataCore.NonQ("INSERT INTO computerpref (ComputerName,Zoom) VALUES (@p0,150)", Environment.MachineName);
			plugin.HookAddCode(Form, "menuItemZoom_Click_bottom");
			Assert.Equal(13, FormOpenDentalA.menuItemAnesthesia.Height);
		}

		[Fact]
		public void SwitchesOff_HooksLeaveThingsAsTheyAre() {
			Plugin plugin = Reset();
			Procedure proc = Procedures.GetOneProc(1, true);
			plugin.HookAddCode(Form.ControlChart, "ContrChart.gridProg_CellDoubleClick_proc", proc, new FormProcEdit(proc));
			Assert.Equal("0", Scalar("SELECT COUNT(*) FROM anesthproclock WHERE ProcNum=1"));
			plugin.HookAddCode(Form.ControlChart, "ContrChart.menuItemSetComplete_Click_procLoop", proc, proc.Copy());
			Assert.Equal("", Scalar("SELECT Note FROM procedurelog WHERE ProcNum=1"));
			SheetField field = new SheetField { FieldName = "pat.HmPhone", FieldValue = "" };
			FormOpenDental.CurPatNum = 2;
			plugin.HookAddCode(new SheetPrinting(), "SheetPrinting.pd_PrintPage_drawFieldLoop", field);
			Assert.Equal("", field.FieldValue);
			ToothInitials.SetValue(1, "3", ToothInitialType.Missing);
			plugin.HookAddCode(new FormProcEdit(proc), "FormProcEdit.butDelete_Click_end", proc);
			Assert.Equal("1", Scalar("SELECT COUNT(*) FROM toothinitial"));
			Form.ControlChart.ModuleSelected(1);
			plugin.HookAddCode(Form.ControlChart, "ContrChart.gridProg_MouseUp_end", Form.ControlChart.menuProgRight, Form.ControlChart.gridProg, Patients.GetPat(1));
			Assert.DoesNotContain("Set Procedure Status", Form.ControlChart.menuProgRight.MenuItems.Cast<MenuItem>().Select(m => m.Text));
			plugin.HookAddCode(Form.ControlChart, "ContrChart.ModuleSelected_end");
			Assert.False(plugin.runOnce);//no chart refresh timer
		}

		[Fact]
		public void HookException_LogsAndTellsTheUser() {
			Plugin plugin = Reset();//no computerpref row: the zoom hook throws
			Exception e = Assert.ThrowsAny<Exception>(() => plugin.HookAddCode(Form, "menuItemZoom_Click_bottom"));
			string log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DentalHost.log");
			File.Delete(log);
			Assert.Contains("MessageBoxForm", AnswerDialogs(f => f.Close(), () => plugin.HookException(e)));
			Assert.Contains(e.GetType().Name, File.ReadAllText(log));
		}
	}
}
