/*
 * Modal prompt for one account entry. OK trims the text into UserEnter, clears cancel and sets
 * DialogResult.OK, which closes a ShowDialog dialog. Cancel, Escape or closing leave cancel true
 * and UserEnter empty.
 */
using System;
using System.Windows.Forms;

namespace RALVAVAN.WindowsImporter
{
	/// <summary>
	/// Asks for the RALVAVAN account (the e-mail kept in UserTable). cancel stays true unless OK is
	/// pressed; UserEnter is the trimmed entry.
	/// </summary>
	public class AccountName : Form
	{
		public bool cancel = true;
		public string UserEnter = "";

		private Label label1;
		private TextBox txtAccount;
		private Button btnOK;
		private Button btnCancel;

		public AccountName()
		{
			InitializeComponent();
		}

		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.txtAccount = new System.Windows.Forms.TextBox();
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(12, 12);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(300, 18);
			this.label1.Text = "RALVAVAN account name (e-mail):";
			// 
			// txtAccount
			// 
			this.txtAccount.Location = new System.Drawing.Point(12, 33);
			this.txtAccount.Name = "txtAccount";
			this.txtAccount.Size = new System.Drawing.Size(300, 20);
			this.txtAccount.TabIndex = 0;
			// 
			// btnOK
			// 
			this.btnOK.Location = new System.Drawing.Point(156, 62);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(75, 23);
			this.btnOK.TabIndex = 1;
			this.btnOK.Text = "OK";
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(237, 62);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(75, 23);
			this.btnCancel.TabIndex = 2;
			this.btnCancel.Text = "Cancel";
			// 
			// AccountName
			// 
			this.AcceptButton = this.btnOK;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(324, 97);
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnOK);
			this.Controls.Add(this.txtAccount);
			this.Controls.Add(this.label1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "AccountName";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "RALVAVAN Account";
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			this.UserEnter = this.txtAccount.Text.Trim();
			this.cancel = false;
			this.DialogResult = DialogResult.OK;
		}
	}
}
