/*
 * Gives the plug-in's windows: a general list-and-edit form over one database table, which several
 * subclasses set up by table, key and column names, plus forms for a patient's anesthetic records,
 * the monitor dashboard, preferences, about and support text, the licensing reminder and a
 * local-note prompt. AnesthTableForm reads its table through DataCore into a ListView and copies
 * the selected row into one text box per column. Its Add, Update and Delete build SQL whose
 * parameters @p0, @p1… follow the column order, and the table is read again after each attempt.
 * FormAnesthesia and FormAnesthPrefs build their controls from AnestheticData.Fields and
 * AnesthPreference.Switches, so those arrays fix both the order of the controls and the columns
 * written.
 */
using System;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using DataConnectionBase;
using OpenDental;
using OpenDentBusiness;

namespace Anesthesia {
	///<summary>Lists the rows of one table; the fields below edit the selected row: Add, Update, Delete.</summary>
	public class AnesthTableForm : Form {
		/// <summary>
		/// Only one row can be selected, and SelectedRow reads only the first selected index.
		/// HideSelection is false, so the chosen row stays highlighted while the user types in the
		/// boxes.
		/// </summary>
		public ListView list = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, HideSelection = false, MultiSelect = false };
		public FlowLayoutPanel panelFields = new FlowLayoutPanel { Dock = DockStyle.Bottom };
		public FlowLayoutPanel panelButtons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 34 };
		public TextBox[] textFields;
		/// <summary>
		/// Holds the result of the last Fill, and list item i shows Table.Rows[i]. SelectedRow
		/// relies on this, so the table and the list must always be filled together.
		/// </summary>
		public DataTable Table;
		/// <summary>
		/// The table name and key column are written straight into the SQL text of every command,
		/// and key must be a column of that table.
		/// </summary>
		private readonly string table, key;
		private readonly string[] columns;

		public AnesthTableForm(string title, string table, string key, params string[] columns) {
			Text = title;
			this.table = table;
			this.key = key;
			this.columns = columns;
			ClientSize = new Size(760, 360);
			textFields = new TextBox[columns.Length];
			// Each row of the fields panel is 52 pixels high and holds up to seven fields, rounded
			// up. For example, 8 columns give (8+6)/7 = 2 rows, or 104 pixels, and 7 columns give
			// one row.
			panelFields.Height = 52 * ((columns.Length + 6) / 7);
			for (int i = 0; i < columns.Length; i++) {
				Panel field = new Panel { Size = new Size(100, 46) };
				field.Controls.Add(new Label { Text = columns[i], Location = new Point(0, 0), Width = 100 });
				// The box is stored inside the Add call, so textFields[i] always lines up with
				// columns[i] and with its label above it.
				field.Controls.Add(textFields[i] = new TextBox { Location = new Point(0, 20), Width = 95 });
				panelFields.Controls.Add(field);
			}
			AddButton("Add", (s, e) => AddRow());
			AddButton("Update", (s, e) => UpdateRow());
			AddButton("Delete", (s, e) => DeleteRow());
			AddButton("Close", (s, e) => Close());
			// Selecting a row copies each column's value into its box. When the selection is
			// cleared the row is null, so the loop does nothing and the boxes keep their old text,
			// which Add will then insert.
			list.SelectedIndexChanged += (s, e) => {
				DataRow row = SelectedRow();
				for (int i = 0; i < columns.Length && row != null; i++) textFields[i].Text = row[columns[i]].ToString();
			};
			// Order matters for docking. The list fills whatever space the two bottom panels
			// leave, and the button panel, added last, sits at the very bottom.
			Controls.Add(list);
			Controls.Add(panelFields);
			Controls.Add(panelButtons);
			// The table is read while the form is being built. If that query fails, the
			// constructor throws.
			Fill();
		}

		/// <summary>
		/// Subclasses use this to add their own buttons, such as Print and Connect, after the four
		/// standard ones. Buttons appear left to right in the order they are added.
		/// </summary>
		public Button AddButton(string text, EventHandler click) {
			Button button = new Button { Text = text, AutoSize = true };
			button.Click += click;
			panelButtons.Controls.Add(button);
			return button;
		}

		public void Fill() {
			// The key column comes first, so the list's first column shows the key and Table has
			// columns.Length + 1 columns, ordered by key. The list columns are rebuilt each time
			// so the headers always match what the query returned.
			Table = DataCore.GetTable("SELECT " + key + "," + string.Join(",", columns) + " FROM " + table + " ORDER BY " + key);
			list.Columns.Clear();
			list.Items.Clear();
			foreach (DataColumn col in Table.Columns) list.Columns.Add(col.ColumnName, 100);
			// Each cell shows the value's ToString, so a database null appears as an empty cell.
			foreach (DataRow row in Table.Rows) list.Items.Add(new ListViewItem(row.ItemArray.Select(v => v.ToString()).ToArray()));
		}

		/// <summary>
		/// Returns null when nothing is selected. The index maps straight onto Table.Rows because
		/// Fill adds one item per row, in order.
		/// </summary>
		public DataRow SelectedRow() => list.SelectedIndices.Count == 0 ? null : Table.Rows[list.SelectedIndices[0]];

		private object[] Values(object keyValue) => textFields.Select(t => (object)t.Text).Concat(new[] { keyValue }).ToArray();

		///<summary>Runs the change and lists the table again; a change the database refuses is shown, and the form stays open.</summary>
		private void Save(string command, params object[] values) {
			try {
				DataCore.NonQ(command, values);
			}
			catch (Exception ex) {
				// A command the database refuses is shown to the user instead of being thrown. The
				// Fill after it still runs, so the list shows what the database really holds.
				MessageBox.Show(Lan.g(this, ex.Message));
			}
			Fill();
		}

		public void AddRow() {
			// Inserts the box texts as a new row without naming the key column. For example,
			// columns A and B give "INSERT INTO t (A,B) VALUES (@p0,@p1)".
			Save("INSERT INTO " + table + " (" + string.Join(",", columns) + ") VALUES ("
				+ string.Join(",", columns.Select((c, i) => "@p" + i)) + ")", Values(null));
		}

		public void UpdateRow() {
			// The key comes from the selected row, not from a box, so editing the boxes cannot
			// send the update to a different row.
			if (SelectedRow() == null) return;
			// For columns A and B with key K this gives "UPDATE t SET A=@p0,B=@p1 WHERE K=@p2".
			Save("UPDATE " + table + " SET " + string.Join(",", columns.Select((c, i) => c + "=@p" + i))
				+ " WHERE " + key + "=@p" + columns.Length, Values(SelectedRow()[key]));
		}

		public void DeleteRow() {
			if (SelectedRow() == null) return;
			// Deletes at once, by the key of the selected row, without asking the user to confirm.
			Save("DELETE FROM " + table + " WHERE " + key + "=@p0", SelectedRow()[key]);
		}
	}

	public class FormAnesthLocations : AnesthTableForm {
		/// <summary>
		/// The subclasses only supply the title, table, key and columns; the base form does all the
		/// reading and writing.
		/// </summary>
		public FormAnesthLocations() : base("Anesthesia Locations", "anesthlocation", "LocationNum",
			"LocationName", "Phone", "Fax", "Email", "Addr1", "City", "State", "Zip") { }
	}

	///<summary>Which provider works at which location (ProviderNum from provider, LocationNum from anesthlocation).</summary>
	public class FormAnesthProvLocations : AnesthTableForm {
		/// <summary>
		/// ProviderNum and LocationNum are typed as plain text; this form does not check them
		/// against the provider or anesthlocation tables.
		/// </summary>
		public FormAnesthProvLocations() : base("Provider Locations", "anesthprovider", "ItemNum", "ProviderNum", "LocationNum") { }
	}

	public class FormAnesthMedSuppliers : AnesthTableForm {
		public FormAnesthMedSuppliers() : base("Anesthetic Medication Suppliers", "anesthmedsupplier", "SupplierIDNum",
			"SupplierName", "Phone", "Fax", "Email") { }
	}

	public class FormAnesthMedsInventory : AnesthTableForm {
		/// <summary>
		/// IsInhalAgent and Hidden are also edited as text, so the user must type a value the
		/// column accepts. If the database refuses it, the error shows in Save's message box.
		/// </summary>
		public FormAnesthMedsInventory() : base("Anesthetic Medication Inventory", "anesthmedsinventory", "AnestheticMedNum",
			"AnesthMedName", "AnesthHowSupplied", "QtyOnHand", "DEASchedule", "IsInhalAgent", "Hidden") { }
	}

	///<summary>Groups of prescriptions (anesthgrouprx); Print prints the selected group for the patient on the default printer.</summary>
	public class FormAnesthPrintGroupRx : AnesthTableForm {
		private readonly Patient patCur;

		public FormAnesthPrintGroupRx(Form owner, object sheet, object rx, Patient pat, object printer)
			: base("Print Grouped Rxs", "anesthgrouprx", "GroupRxNum", "GroupRxName", "Rx1", "Rx2", "Rx3", "Rx4") {
			patCur = pat;
			// Sets DialogResult, which closes the modal form, only when a group was selected and
			// printed.
			AddButton("Print", (s, e) => { if (Print(false) != null) DialogResult = DialogResult.OK; });
		}

		///<summary>The printed lines of the selected group (null when none is selected); printed unless quiet.</summary>
		public string[] Print(bool quiet) {
			DataRow row = SelectedRow();
			if (row == null) return null;
			// Builds six lines: a heading with the patient's name and today's date, a blank line,
			// then the four Rx columns. Empty Rx columns print as blank lines.
			string[] lines = { "Rx for " + patCur.FName + " " + patCur.LName + "   " + DateTime.Today.ToShortDateString(), "",
				row["Rx1"].ToString(), row["Rx2"].ToString(), row["Rx3"].ToString(), row["Rx4"].ToString() };
			// When quiet is true the lines are returned without printing, so a caller can get the
			// text without a printer.
			if (!quiet) {
				PrintDocument doc = new PrintDocument();
				// The whole text is drawn as one string at (60,60) on a single page in the form's
				// font; nothing splits it across pages.
				doc.PrintPage += (s, e) => e.Graphics.DrawString(string.Join("\r\n", lines), Font, Brushes.Black, 60, 60);
				doc.Print();
			}
			return lines;
		}
	}

	///<summary>The patient's anesthetic records: add, delete, and edit a record's data.</summary>
	public class FormAnesthesia : Form {
		/// <summary>
		/// Each item is the text "#number date"; SelectedRecord parses the number back out of it.
		/// </summary>
		public ListBox listRecords = new ListBox { Location = new Point(8, 8), Size = new Size(200, 300) };
		public TextBox[] textFields = new TextBox[AnestheticData.Fields.Length];
		private readonly Patient patCur;

		public FormAnesthesia(Patient pat, AnestheticData data) {
			patCur = pat;
			Text = "Anesthetic Record - " + pat.FName + " " + pat.LName;
			ClientSize = new Size(480, 360);
			// Label i and box i share a row 28 pixels high, so the nine fields run down to y =
			// 232.
			for (int i = 0; i < textFields.Length; i++) {
				Controls.Add(new Label { Text = AnestheticData.Fields[i], Location = new Point(220, 12 + i * 28), Width = 80 });
				textFields[i] = new TextBox { Location = new Point(305, 8 + i * 28), Width = 160 };
				Controls.Add(textFields[i]);
			}
			Button butNew = new Button { Text = "New", Location = new Point(8, 320) };
			Button butDelete = new Button { Text = "Delete", Location = new Point(90, 320) };
			Button butSave = new Button { Text = "Save", Location = new Point(305, 320) };
			Button butClose = new Button { Text = "Close", Location = new Point(390, 320), DialogResult = DialogResult.Cancel };
			// Adds a record together with its empty data row, then lists the records again with
			// the new one selected. That selection fires FillData.
			butNew.Click += (s, e) => FillRecords(AnestheticRecords.Insert(patCur.PatNum));
			// Deletes the data row and then the record. Refilling with 0 leaves nothing selected.
			butDelete.Click += (s, e) => { if (SelectedRecord() > 0) { AnestheticRecords.Delete(SelectedRecord()); FillRecords(0); } };
			butSave.Click += (s, e) => SaveData();
			listRecords.SelectedIndexChanged += (s, e) => FillData();
			Controls.AddRange(new Control[] { listRecords, butNew, butDelete, butSave, butClose });
			FillRecords(0);
		}

		/// <summary>
		/// Gets the number back from the item text. For example, "#12 …" is split at the first
		/// space into "#12", and trimming '#' leaves 12. A result of 0 means nothing is selected,
		/// and the New, Delete and Save paths treat it that way.
		/// </summary>
		public long SelectedRecord() => listRecords.SelectedItem == null ? 0 : Convert.ToInt64(listRecords.SelectedItem.ToString().Split(' ')[0].TrimStart('#'));

		public void FillRecords(long selectNum) {
			listRecords.Items.Clear();
			foreach (DataRow row in AnestheticRecords.GetForPat(patCur.PatNum).Rows) {
				int i = listRecords.Items.Add("#" + row[0] + " " + row[1]);
				// Selecting the item whose number equals selectNum fires SelectedIndexChanged and
				// so FillData. Passing 0 selects nothing unless a record is numbered 0.
				if (SIn.Long(row[0].ToString()) == selectNum) listRecords.SelectedIndex = i;
			}
		}

		public void FillData() {
			// Loads the anestheticdata row of the selected record. When there is no row, every box
			// is cleared.
			DataTable table = AnestheticQueries.GetAnestheticData(SelectedRecord());
			for (int i = 0; i < textFields.Length; i++) {
				// Columns are read by field name, so the row must contain every column named in
				// AnestheticData.Fields.
				textFields[i].Text = table.Rows.Count == 0 ? "" : table.Rows[0][AnestheticData.Fields[i]].ToString();
			}
		}

		public void SaveData() {
			if (SelectedRecord() == 0) return;
			// Builds the box texts followed by the record number. With nine fields this gives SET
			// PatWgt=@p0,…,VSMName=@p8 WHERE AnestheticRecordNum=@p9.
			object[] values = new object[textFields.Length + 1];
			string sets = "";
			for (int i = 0; i < textFields.Length; i++) {
				values[i] = textFields[i].Text;
				sets += (i > 0 ? "," : "") + AnestheticData.Fields[i] + "=@p" + i;
			}
			values[textFields.Length] = SelectedRecord();
			// This only updates. The data row is created by AnestheticRecords.Insert, and a record
			// without one is matched by no row, so nothing is written.
			DataCore.NonQ("UPDATE anestheticdata SET " + sets + " WHERE AnestheticRecordNum=@p" + textFields.Length, values);
		}
	}

	///<summary>The vital-sign monitors (anesthvsmdata) and the readings of the anesthetic record (anesthvsdata).
	///Connect sends the selected monitor a query through MindRayConnector.</summary>
	public class FormVSMDashboard : AnesthTableForm {
		/// <summary>
		/// Shows the anesthvsdata readings of the record given to the constructor, reloaded after
		/// every Connect.
		/// </summary>
		public DataGridView gridReadings = new DataGridView { Dock = DockStyle.Bottom, Height = 140, ReadOnly = true, AllowUserToAddRows = false };
		public Label labelStatus = new Label { AutoSize = true };
		private readonly long anestheticRecordNum;

		public FormVSMDashboard(string vsmName, long anestheticRecordNum, bool isDocked)
			: base("VSM Dashboard", "anesthvsmdata", "VSMNum", "VSMName", "IPAddress", "Port", "Location", "InUse", "InUseBy") {
			this.anestheticRecordNum = anestheticRecordNum;
			AddButton("Connect", (s, e) => Connect());
			panelButtons.Controls.Add(labelStatus);
			Controls.Add(gridReadings);
			gridReadings.DataSource = AnestheticQueries.GetAnesthVSData(anestheticRecordNum);
		}

		///<summary>Queries the selected monitor; on its accept it is marked in use by this computer.</summary>
		public bool Connect() {
			DataRow row = SelectedRow();
			if (row == null) return false;
			// The IP and port are read from the row's text and trimmed, and the port text goes
			// through SIn.Long before being cast to int.
			string ip = row["IPAddress"].ToString().Trim();
			int port = (int)SIn.Long(row["Port"].ToString().Trim());
			// One timestamp, to the second, serves as the message time, the control id and the
			// query id.
			string now = DateTime.Now.ToString("yyyyMMddHHmmss");
			// Builds an HL7 query: an MSH header naming this computer and the message type
			// QRY^R02, then a QRD query segment. Each segment ends with a carriage return, as HL7
			// requires.
			string query = "MSH|^~\\&|Anesthesia|" + Environment.MachineName + "|||" + now + "||QRY^R02|" + now + "|P|2.3.1\r"
				+ "QRD|" + now + "|R|I|Q" + now + "|||||RES\r";
			bool accepted = MindRayConnector.MindrayHL7Connect(ip, port, query);
			labelStatus.Text = row["VSMName"] + " (" + ip + ":" + port + (accepted ? ") accepted the query" : ") did not accept the query");
			// Only a monitor that accepts the query is marked in use by this computer and tied to
			// this record, and then the list is read again. After a refusal nothing is written to
			// the database.
			if (accepted) {
				DataCore.NonQ("UPDATE anesthvsmdata SET InUse=1,InUseBy=@p0,AnestheticRecordNum=@p1 WHERE VSMNum=@p2",
					Environment.MachineName, anestheticRecordNum, row["VSMNum"]);
				Fill();
			}
			// The readings are reloaded whether or not the monitor accepted.
			gridReadings.DataSource = AnestheticQueries.GetAnesthVSData(anestheticRecordNum);
			return accepted;
		}
	}

	///<summary>Names the plug-in and its version; without an owner it is a dialog, with one a splash screen.</summary>
	public class FormAbout : Form {
		public FormAbout(Form owner) {
			Text = "About Anesthesia";
			ClientSize = new Size(360, 110);
			StartPosition = FormStartPosition.CenterScreen;
			// The version shown is the plug-in assembly's own version.
			Controls.Add(new Label { Text = "Anesthesia plug-in\r\nVersion " + Assembly.GetExecutingAssembly().GetName().Version,
				Location = new Point(12, 12), Size = new Size(330, 50) });
			// With no owner, a Close button returning OK lets the form close as a modal dialog.
			// With an owner there is no button, so the caller has to close the splash screen.
			if (owner == null) {
				Button butClose = new Button { Text = "Close", Location = new Point(270, 75), DialogResult = DialogResult.OK };
				Controls.Add(butClose);
			}
		}
	}

	public class FormSupportInfo : Form {
		public FormSupportInfo() {
			Text = "Support Information";
			ClientSize = new Size(400, 120);
			// Shows both the plug-in assembly's version and the database version stored in the
			// preference table, side by side.
			Controls.Add(new Label { Location = new Point(12, 12), Size = new Size(380, 75), Text = "Plug-in version: "
				+ Assembly.GetExecutingAssembly().GetName().Version + "\r\nDatabase version: " + AnestheticRecords.GetAssemblyNum()
				+ "\r\nComputer: " + Environment.MachineName + "\r\nSupport: Contoso Plugins, 555-0100" });
			Controls.Add(new Button { Text = "Close", Location = new Point(310, 90), DialogResult = DialogResult.OK });
		}
	}

	///<summary>The plug-in's switches; SaveData writes them.</summary>
	public class FormAnesthPrefs : Form {
		/// <summary>
		/// There is one check box per name in Switches, in the same order, and SaveData relies on
		/// that shared index.
		/// </summary>
		public CheckBox[] checkSwitches = new CheckBox[AnesthPreference.Switches.Length];
		public NumericUpDown numInterval = new NumericUpDown { Maximum = 3600, Width = 70 };

		public FormAnesthPrefs(Patient pat) {
			Text = "Anesthesia Preferences";
			ClientSize = new Size(320, 70 + checkSwitches.Length * 24);
			DataTable table = AnestheticQueries.GetPrefs();
			for (int i = 0; i < checkSwitches.Length; i++) {
				checkSwitches[i] = new CheckBox { Text = AnesthPreference.Switches[i], Location = new Point(12, 8 + i * 24), Width = 280,
					Checked = table.Rows.Count > 0 && SIn.Bool(table.Rows[0][AnesthPreference.Switches[i]].ToString()) };
				Controls.Add(checkSwitches[i]);
			}
			int y = 12 + checkSwitches.Length * 24;
			// With no row, the interval starts at 15, the same as AnesthPreference's default
			// ChartRefInterval.
			numInterval.Value = table.Rows.Count > 0 ? Convert.ToDecimal(table.Rows[0]["ChartRefInterval"]) : 15;
			numInterval.Location = new Point(190, y);
			Controls.Add(new Label { Text = "Chart refresh (seconds)", Location = new Point(12, y + 4), Width = 170 });
			Controls.Add(numInterval);
			// OK only closes the form with DialogResult OK. Nothing is saved until the caller
			// calls SaveData.
			Button butOK = new Button { Text = "OK", Location = new Point(230, y + 28), DialogResult = DialogResult.OK };
			Controls.Add(butOK);
			AcceptButton = butOK;
		}

		public void SaveData(AnesthPreference pref) {
			for (int i = 0; i < checkSwitches.Length; i++) {
				// Each check box's state is set by reflection on the field with its name, so every
				// entry in Switches must be a public bool field of AnesthPreference.
				typeof(AnesthPreference).GetField(AnesthPreference.Switches[i]).SetValue(pref, checkSwitches[i].Checked);
			}
			// NumericUpDown shows no decimal places by default, so the cast to int loses nothing.
			// Save then writes the whole row.
			pref.ChartRefInterval = (int)numInterval.Value;
			AnesthPrefs.Save(pref);
		}
	}

	///<summary>Tells that the licence has expired or soon will; the user may ask to be reminded in a week.</summary>
	public class FormLicensingReminder : Form {
		public FormLicensingReminder(DateTime licenseExpiresDate) {
			Text = "Anesthesia Licensing";
			ClientSize = new Size(420, 100);
			// DateTime.MinValue means there is no licence. Any other date before today reads
			// "expired"; today or later reads "expires".
			string text = licenseExpiresDate == DateTime.MinValue ? "This computer has no valid Anesthesia licence."
				: "Your Anesthesia licence " + (licenseExpiresDate < DateTime.Today ? "expired" : "expires") + " on " + licenseExpiresDate.ToShortDateString() + ".";
			Controls.Add(new Label { Text = text, Location = new Point(12, 12), Size = new Size(400, 40) });
			Button butRemind = new Button { Text = "Remind me in 7 days", Location = new Point(12, 60), Width = 160, DialogResult = DialogResult.OK };
			// Stores now plus seven days as the only reminder row, because SetReminderDate first
			// deletes the old one. The button's DialogResult then closes the form.
			butRemind.Click += (s, e) => AnesthLicensingReminders.SetReminderDate(DateTime.Now.AddDays(7));
			Button butClose = new Button { Text = "Close", Location = new Point(330, 60), DialogResult = DialogResult.Cancel };
			Controls.AddRange(new Control[] { butRemind, butClose });
		}
	}

	///<summary>Asks for the local anesthesia note (localNote) of a procedure.</summary>
	public class FormAddNotes : Form {
		/// <summary>
		/// Stays "" unless OK is clicked; the caller reads it after the dialog closes.
		/// </summary>
		public string localNote = "";
		public TextBox textNote = new TextBox { Location = new Point(12, 12), Width = 300 };

		public FormAddNotes(long noteType, object sender, Procedure procCur, Procedure procOld, ODtextBox textNotes) {
			Text = "Local Anesthesia";
			ClientSize = new Size(330, 80);
			Button butOK = new Button { Text = "OK", Location = new Point(237, 45), DialogResult = DialogResult.OK };
			butOK.Click += (s, e) => localNote = textNote.Text;
			Controls.AddRange(new Control[] { textNote, butOK });
			AcceptButton = butOK;
		}
	}

	///<summary>Only the type of a field so far.</summary>
	public class FormEKG : Form { }
}
