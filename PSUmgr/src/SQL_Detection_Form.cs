/*
 * Probes the two local SQL Server instances when the dialog loads and marks each radio button
 * "(found)" or "(not found)". Unless setSelection has already picked one, it then checks the first
 * instance that answered. The caller may call setSelection before showing the dialog. OK or Cancel
 * then writes sqltype, sets DialogResult and closes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Data.SqlClient;

namespace SQL_Detection
{
	/// <summary>
	/// Lets the user choose the SQL Server that holds the RALVAVAN databases: SQL Server 2000 / MSDE
	/// at (local) ("sql2000") or SQL Server 2005 Express at (local)\SQLExpress ("sql2005express").
	/// Each choice shows whether that server answers. sqltype is the choice after OK, empty after
	/// Cancel.
	/// </summary>
	public class SQL_Detection_Form : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.RadioButton radioButton1;
		private System.Windows.Forms.RadioButton radioButton2;
		private System.Windows.Forms.Button button1;
		private System.Windows.Forms.Button button2;

		public string sqltype = "";

		public SQL_Detection_Form()
		{
			InitializeComponent();
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.radioButton1 = new System.Windows.Forms.RadioButton();
			this.radioButton2 = new System.Windows.Forms.RadioButton();
			this.button1 = new System.Windows.Forms.Button();
			this.button2 = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 16);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(360, 24);
			this.label1.TabIndex = 0;
			this.label1.Text = "Select the SQL Server that holds the RALVAVAN databases:";
			// 
			// radioButton1
			// 
			this.radioButton1.Location = new System.Drawing.Point(24, 48);
			this.radioButton1.Name = "radioButton1";
			this.radioButton1.Size = new System.Drawing.Size(352, 24);
			this.radioButton1.TabIndex = 1;
			this.radioButton1.Text = "SQL Server 2000 / MSDE - (local)";
			// 
			// radioButton2
			// 
			this.radioButton2.Location = new System.Drawing.Point(24, 80);
			this.radioButton2.Name = "radioButton2";
			this.radioButton2.Size = new System.Drawing.Size(352, 24);
			this.radioButton2.TabIndex = 2;
			this.radioButton2.Text = "SQL Server 2005 Express - (local)\\SQLExpress";
			// 
			// button1
			// 
			this.button1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.button1.Location = new System.Drawing.Point(104, 120);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(75, 23);
			this.button1.TabIndex = 3;
			this.button1.Text = "&OK";
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// button2
			// 
			this.button2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.button2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.button2.Location = new System.Drawing.Point(216, 120);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(75, 23);
			this.button2.TabIndex = 4;
			this.button2.Text = "&Cancel";
			this.button2.Click += new System.EventHandler(this.button2_Click);
			// 
			// SQL_Detection_Form
			// 
			this.AcceptButton = this.button1;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.BackColor = System.Drawing.Color.Khaki;
			this.CancelButton = this.button2;
			this.ClientSize = new System.Drawing.Size(396, 160);
			this.Controls.Add(this.button2);
			this.Controls.Add(this.button1);
			this.Controls.Add(this.radioButton2);
			this.Controls.Add(this.radioButton1);
			this.Controls.Add(this.label1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "SQL_Detection_Form";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Ralvavan SQL Server detection";
			this.Load += new System.EventHandler(this.SQL_Detection_Form_Load);
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// Preselects "sql2000" or "sql2005express".
		/// </summary>
		public void setSelection(string sType)
		{
			// Any other value, including an empty one, clears both buttons, so Load picks a button
			// from the probe results.
			radioButton1.Checked = (sType == "sql2000");
			radioButton2.Checked = (sType == "sql2005express");
		}

		/// <summary>
		/// True when a connection with Windows authentication to sServer opens.
		/// </summary>
		public static bool IsInstalled(string sServer)
		{
			try
			{
				// connect timeout=5 limits each probe to about five seconds, and the using block
				// closes the connection again. Both probes run on the UI thread during Load.
				using (SqlConnection sql = new SqlConnection("integrated security=SSPI;connect timeout=5;data source=" + sServer + ";"))
				{
					sql.Open();
				}
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

		private void SQL_Detection_Form_Load(object sender, System.EventArgs e)
		{
			this.Cursor = Cursors.WaitCursor;
			bool b2000 = IsInstalled("(local)");
			bool bExpress = IsInstalled(@"(local)\SQLExpress");
			this.Cursor = Cursors.Default;
			radioButton1.Text = "SQL Server 2000 / MSDE - (local)" + (b2000 ? "  (found)" : "  (not found)");
			radioButton2.Text = "SQL Server 2005 Express - (local)\\SQLExpress" + (bExpress ? "  (found)" : "  (not found)");
			// For example, with both found radioButton1 wins. With neither found nothing is
			// checked, and OK then returns an empty sqltype.
			if (!radioButton1.Checked && !radioButton2.Checked)
			{
				radioButton1.Checked = b2000;
				radioButton2.Checked = !b2000 && bExpress;
			}
		}

		private void button1_Click(object sender, System.EventArgs e)
		{
			if (radioButton1.Checked)
				sqltype = "sql2000";
			else if (radioButton2.Checked)
				sqltype = "sql2005express";
			else
				sqltype = "";
			this.DialogResult = DialogResult.OK;
			this.Close();
		}

		private void button2_Click(object sender, System.EventArgs e)
		{
			sqltype = "";
			this.DialogResult = DialogResult.Cancel;
			this.Close();
		}
	}
}
