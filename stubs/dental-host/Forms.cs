// STAND-IN for the dental practice program's windows and controls (OpenDental, OpenDental.UI) that
// host the Anesthesia plug-in: the main form with the control tree the plug-in looks up by name
// ("menuMain" holding the MenuStripOD "menuStripOD1", the chart "ControlChart"), the chart, the
// procedure form, the backup form. Only what the plug-in (and a host program) calls; the host
// program calls the plug-in's hooks itself.
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using OpenDentBusiness;
using OpenDental.UI;

namespace OpenDental.UI {
	///<summary>The main menu's container.</summary>
	public class MenuOD : Panel { }

	public class MenuStripOD : MenuStrip { }

	public class MenuItemOD : ToolStripMenuItem {
		public void Add(MenuItemOD item) { DropDownItems.Add(item); }
		public void AddSeparator() { DropDownItems.Add(new ToolStripSeparator()); }
	}

	public class GridRow {
		public object Tag;
		public List<string> Cells = new List<string>();
	}

	///<summary>A list of rows; call Fill after changing ListGridRows.</summary>
	public class GridOld : ListView {
		public List<GridRow> ListGridRows = new List<GridRow>();

		public GridOld() { View = View.Details; FullRowSelect = true; HideSelection = false; }

		public new int[] SelectedIndices => base.SelectedIndices.Cast<int>().ToArray();

		public void Fill(params string[] columns) {
			BeginUpdate();
			Columns.Clear();
			Items.Clear();
			foreach (string c in columns) Columns.Add(c, 110);
			foreach (GridRow row in ListGridRows) Items.Add(new ListViewItem(row.Cells.ToArray()));
			EndUpdate();
		}
	}

	public class GridOD : GridOld { }
}

namespace OpenDental {
	public class ODtextBox : TextBox {
		public ODtextBox() { Multiline = true; }
	}

	public class ValidDate : TextBox { }

	public class ButtonClicked_EventArgs : EventArgs { }

	public static class MsgBox {
		public static void Show(object sender, string text) { MessageBox.Show(text); }
	}

	///<summary>Scales sizes by the zoom the user picked.</summary>
	public class LayoutManager {
		public float ZoomFactor = 1f;
		public int Scale(int val) => (int)Math.Round(val * ZoomFactor);
		public Size ScaleSize(Size size) => new Size(Scale(size.Width), Scale(size.Height));
	}

	public class FormODBase : Form {
		public LayoutManager LayoutManager = new LayoutManager();
		public void InitializeLayoutManager() { LayoutManager = new LayoutManager(); }
	}

	///<summary>The main window.</summary>
	public class FormOpenDental : FormODBase {
		public static long CurPatNum;
		public static long PatNumCur { get => CurPatNum; set => CurPatNum = value; }
		public Panel panelTop = new Panel { Name = "panelTop", Dock = DockStyle.Top, Height = 26 };
		public MenuOD menuMain = new MenuOD { Name = "menuMain", Dock = DockStyle.Fill };
		public MenuStripOD menuStripOD1 = new MenuStripOD { Name = "menuStripOD1", Dock = DockStyle.Fill };
		public ControlChart ControlChart = new ControlChart { Name = "ControlChart", Dock = DockStyle.Fill };

		public FormOpenDental() {
			Text = "Dental practice (stand-in)";
			ClientSize = new Size(900, 600);
			menuMain.Controls.Add(menuStripOD1);
			panelTop.Controls.Add(menuMain);
			Controls.Add(ControlChart);
			Controls.Add(panelTop);
		}
	}

	///<summary>The chart module: the patient's procedures, the missing teeth and the procedure list's menu.</summary>
	public class ControlChart : UserControl {
		public GridOD gridProg = new GridOD { Name = "gridProg", Dock = DockStyle.Fill };
		public Label labelMissing = new Label { Name = "labelMissing", Dock = DockStyle.Bottom, Height = 24 };
		public ContextMenu menuProgRight = new ContextMenu();
		public long PatNum;

		public ControlChart() {
			menuProgRight.MenuItems.Add("Edit");
			menuProgRight.MenuItems.Add("Set Complete");
			menuProgRight.MenuItems.Add("Print Progress Notes");
			Controls.Add(gridProg);
			Controls.Add(labelMissing);
		}

		public void InitializeOnStartup() { }

		public void ModuleSelected(long patNum, bool isClinicRefresh = false) {
			PatNum = patNum;
			RefreshModuleScreen(false);
		}

		public void RefreshModuleScreen(bool isClinicRefresh) {
			FillProgNotes(false, true, false, false, true);
		}

		///<summary>Fills the procedure list (each row's Tag the DataRow with its ProcNum) and the missing teeth.</summary>
		public void FillProgNotes(bool a, bool b, bool c, bool d, bool e) {
			DataTable t = DataCore.GetTable("SELECT p.ProcNum,c.ProcCode,p.ToothNum,p.ProcStatus,p.Note FROM procedurelog p "
				+ "LEFT JOIN procedurecode c ON c.CodeNum=p.CodeNum WHERE p.PatNum=@p0 ORDER BY p.ProcNum", PatNum);
			gridProg.ListGridRows.Clear();
			foreach (DataRow r in t.Rows) {
				GridRow row = new GridRow { Tag = r };
				row.Cells.AddRange(new[] { r["ProcNum"].ToString(), r["ProcCode"].ToString(), r["ToothNum"].ToString(),
					((ProcStat)Convert.ToInt32(r["ProcStatus"])).ToString(), r["Note"].ToString().Replace("\r", " ").Replace("\n", " ") });
				gridProg.ListGridRows.Add(row);
			}
			gridProg.Fill("ProcNum", "Code", "Tooth", "Status", "Note");
			labelMissing.Text = "Missing teeth: " + string.Join(", ", DataCore.GetTable(
				"SELECT ToothNum FROM toothinitial WHERE PatNum=@p0 AND InitialType=@p1", PatNum, (int)ToothInitialType.Missing)
				.Rows.Cast<DataRow>().Select(r => r[0].ToString()));
		}
	}

	///<summary>Edits one procedure's note; the host program saves it on OK.</summary>
	public class FormProcEdit : FormODBase {
		public ODtextBox textNotes = new ODtextBox { Name = "textNotes", Location = new Point(12, 40), Size = new Size(360, 150) };
		public Button butOK = new Button { Text = "OK", Location = new Point(12, 240) };
		public Button butSetComplete = new Button { Text = "Set Complete", Location = new Point(100, 240), Width = 100 };
		public Button butDelete = new Button { Text = "Delete", Location = new Point(210, 240) };
		public Button butCancel = new Button { Text = "Cancel", Location = new Point(300, 240), DialogResult = DialogResult.Cancel };

		public FormProcEdit(Procedure proc) {
			Text = "Procedure " + proc.ProcNum + " tooth " + proc.ToothNum;
			ClientSize = new Size(520, 280);
			textNotes.Text = proc.Note;
			Controls.AddRange(new Control[] { textNotes, butOK, butSetComplete, butDelete, butCancel });
			CancelButton = butCancel;
		}
	}

	///<summary>Saves every table of the practice database as XML files into a folder.</summary>
	public class FormBackup : Form {
		public TextBox textFolder = new TextBox { Location = new Point(12, 12), Width = 360 };
		public Label labelResult = new Label { Location = new Point(12, 70), Size = new Size(360, 40) };

		public FormBackup() {
			Text = "Backup";
			ClientSize = new Size(390, 120);
			textFolder.Text = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Backups", DateTime.Now.ToString("yyyyMMdd-HHmmss"));
			Button butBackup = new Button { Text = "Backup", Location = new Point(12, 40) };
			butBackup.Click += (s, e) => Backup();
			Controls.AddRange(new Control[] { textFolder, butBackup, labelResult, new Button { Text = "Close", Location = new Point(297, 40), DialogResult = DialogResult.OK } });
		}

		public int Backup() {
			Directory.CreateDirectory(textFolder.Text);
			DataTable tables = DataCore.GetTable("SHOW TABLES");
			foreach (DataRow r in tables.Rows) {
				DataTable t = DataCore.GetTable("SELECT * FROM `" + r[0] + "`");
				t.TableName = r[0].ToString();
				t.WriteXml(Path.Combine(textFolder.Text, t.TableName + ".xml"), XmlWriteMode.WriteSchema);
			}
			labelResult.Text = tables.Rows.Count + " tables saved to " + textFolder.Text;
			return tables.Rows.Count;
		}
	}
}
