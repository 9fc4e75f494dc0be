using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using OpenDentBusiness;
using System.Linq;
using OpenDental;

namespace Anesthesia {
	///<summary>This Form extends the ProcEdit Form. Anything that happens on any of their events is stored here.</summary>

	public class FormProcEditA : Form {
		///<summary>The formProcEdit instance that is calling events.</summary>
		public static FormProcEdit formPE;
        public static FormODBase formODBase;
        
        public static FormProcEditA formProcEditA;
        public static FormAddNotes formAN;
		public EventArgs E;
		///<summary>A Local Anesthesia button to add text to the procedure note.</summary>
		public static Button butLocal;
		///<summary>The local anesthesia note that is sent back from FormAddNotes.</summary>
		public static string localNote;

		private System.ComponentModel.IContainer components = new System.ComponentModel.Container();

		///<summary>This Form extends the ProcEdit Form.</summary>
		public FormProcEditA(Procedure ProcCur, Procedure ProcOld, long ProvNum) {
			InitializeComponent();
			_procCur=ProcCur;
			_procOld=ProcOld;
			provNum=ProvNum;
		}

		///<summary>Clean up any resources being used.</summary>
		protected override void Dispose( bool disposing ) {
			if( disposing ) {
				if(components != null) {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		///<summary>Required method for Designer support - do not modify the contents of this method with the code editor.</summary>
		private void InitializeComponent() {
			butLocal=new Button();
			this.SuspendLayout();
			// butLocal
			butLocal.BackColor=System.Drawing.Color.FromArgb(((int)(((byte)(255)))),((int)(((byte)(192)))),((int)(((byte)(128)))));
			butLocal.Location=new System.Drawing.Point(392,193);
			butLocal.Name="butLocal";
			butLocal.Size=new System.Drawing.Size(110,24);
			butLocal.TabIndex=0;
			butLocal.Text="Local anesthesia";
			butLocal.UseVisualStyleBackColor=false;
			butLocal.Click+=new System.EventHandler(butLocal_Click);
			// Form
			this.BackColor=System.Drawing.Color.White;
			this.ClientSize=new System.Drawing.Size(962,696);
			this.ControlBox=false;
			this.Controls.Add(butLocal);
			this.Name="FormProcEditA";
			this.Opacity=0D;
			this.ResumeLayout(false);
		}
		#endregion

		///<summary>An extension of FillControlsOnStartup_end(). AnesthProcEdit calls this method.</summary>
		public static void FillControlsOnStartup_end(FormProcEdit sender,Procedure procCur, Procedure procOld){
			// These fields are static and shared, so each window's startup overwrites them, and
			// butLocal_Click uses whatever was set last.
			_procCur=new Procedure();
			_procCur=procCur;
			_procOld=procOld;
			butLocal=new Button();
			butLocal.Location=new System.Drawing.Point(387,208);
			int w=387;
			int h=208;
			// Coordinates go through the window's LayoutManager so the button lines up at any
			// scale.
			w=sender.LayoutManager.Scale(w);
			h=sender.LayoutManager.Scale(h);
			butLocal.Location=new System.Drawing.Point(w,h);
			butLocal.Size=new System.Drawing.Size(120,24);
			butLocal.Size=sender.LayoutManager.ScaleSize(butLocal.Size);
			butLocal.BackColor=Color.FromArgb(((int)(((byte)(255)))),((int)(((byte)(192)))),((int)(((byte)(128)))));
			butLocal.Name="butLocal";
			butLocal.TabIndex=0;
			butLocal.Text="Local anesthesia";
			butLocal.Click+=new System.EventHandler(butLocal_Click);
			sender.Controls.Add(butLocal);
			// Keeps the added button from being hidden behind existing controls.
			butLocal.BringToFront();
		}


		///<summary>The local anesthesia button that is displayed on the procedure edit window.</summary>
		public static void butLocal_Click(object sender, EventArgs e) {
			FormAddNotes FAN=new FormAddNotes(0,sender,_procCur,_procOld,textNotes);
            FAN.ShowDialog();
            
            if(FAN.DialogResult == System.Windows.Forms.DialogResult.OK) {
                ProcedureCode procCodeCur = new ProcedureCode();
                if(AnesthPrefs.SplitNotes()) {
                    ProcList=Procedures.Refresh(FormOpenDental.PatNumCur);
                    procCodeCur.DefaultNote=UpperLowerNoteFixFromMenu(sender,_procCur,_procOld,textNotes);
                }
                else
                    procCodeCur.DefaultNote += ProcCodeNotes.GetNote(provNum,_procCur.CodeNum,ProcStat.C,false);
                Form f = ((Control)sender).FindForm();
                // Find searches child controls recursively. Index 0 requires the form to contain a
                // control named textNotes.
                Control[] getNotes = f.Controls.Find("textNotes",true);
                // For example, a local note of "Lido" gives "Local Anesthesia: Lido", a blank
                // line, then the default note.
                getNotes[0].Text = "Local Anesthesia: "+FAN.localNote + "\r\n\r\n"+procCodeCur.DefaultNote;
			}
        }

		public static ODtextBox textNotes=new ODtextBox();///<summary>This is the odtextNotes to grab from and to compare _procOld.Note to.</summary>
		public static string beforeDelim;
		public static string afterDelim;
		public static Procedure _procCur=new Procedure();
		public static Procedure _procOld;
		public static List<Procedure> ProcList;
		public static long provNum;
		///<summary>In the following method, textNotes is used instead of calling back and forth or returning early with "textNotes.Text = _procCur.Note;" because it's easier this way and highly unlikely there will be any discrepancies.</summary>		
		public static string UpperLowerNoteFixFromMenu(object sender,Procedure procCur,Procedure procOld,ODtextBox textNotes){
			string q=textNotes.Text;
			Procedure pr=procOld;
			// If either note is empty, the note comes from the code's default and is split.
			// Otherwise the old note is used whole for both parts.
			if(procOld.Note == string.Empty || procCur.Note == string.Empty || procOld.Note == null) {
				procCur.Note=ProcCodeNotes.GetNote(procCur.ProvNum,procCur.CodeNum,(ProcStat)0,false);
				beforeDelim=procCur.Note;
				afterDelim=procCur.Note;
				// The default note is split on this delimiter into an upper part (before it) and a
				// lower part (after it). For example, "A\n+-+\nB" gives "A" and "B". With no
				// delimiter there is only one substring, so reading index 1 throws, the catch
				// swallows it, and afterDelim keeps the whole note.
				string[] delimiter={"\n+-+\n"};
				string[] substrings=beforeDelim.Split(delimiter,StringSplitOptions.None);
				beforeDelim=substrings[0];
				try {
					afterDelim=substrings[1];
				}
				catch { }
				// With no tooth number, the default note just fetched is what gets shown
				// and returned.
				if(procCur.ToothNum == string.Empty) {
					Procedures.Update(procCur,procOld);
					textNotes.Text = procCur.Note;
					return textNotes.Text;
				}
			}
			else {
				beforeDelim=procOld.Note;
				afterDelim=procOld.Note;
			}
			string b=beforeDelim;
			string a=afterDelim;
			// The letter patterns are tested before the numeric branches because Convert.ToInt64
			// throws on letters.
			var toothNumBefore=new Regex("^([a-jA-J]S?)*$");//Tooth numbers are from a-j.
			var toothNumAfter=new Regex("^[k-tK-TKSLSMSNSOSPSQSRSSSTS]*$");//Tooth numbers are from k-t.
			if(procCur.ToothNum != "") {
				if(toothNumBefore.IsMatch(procCur.ToothNum)) {
					if(procCur.Note != procOld.Note) procCur.Note=b;
					if(procCur.Note != "") {
						procOld.Note=string.Empty;
					}					
				}
				else if(toothNumAfter.IsMatch(procCur.ToothNum)) {
					if(procCur.Note != procOld.Note) procCur.Note=a;
					if(procCur.Note != "") {
						procOld.Note=string.Empty;
					}					
				}
				else if(Convert.ToInt64(procCur.ToothNum) < 17 || Convert.ToInt64(procCur.ToothNum) > 50 && !(Convert.ToInt64(procCur.ToothNum) > 66)) {//Between 1-16 and 51-66
					if(procCur.Note != procOld.Note) procCur.Note=b;
					if(procCur.Note != "") {
						procOld.Note=string.Empty;
					}					
				}
				else if(Convert.ToInt64(procCur.ToothNum) > 16 || Convert.ToInt64(procCur.ToothNum) > 66 && !(Convert.ToInt64(procCur.ToothNum) > 82)) {//17 and above
					if(procCur.Note != procOld.Note) procCur.Note=a;
					if(procCur.Note != "") {
						procOld.Note=string.Empty;
					}					
				}
			}			
			else if(procCur.ToothNum == "") {
				if(procCur.Note != "")procCur.Note=procOld.Note;
			}
			Procedures.Update(procCur,procOld);
			textNotes.Text = procCur.Note;
			return textNotes.Text;
		}
	}

}
