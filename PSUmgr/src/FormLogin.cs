/*
 * Blocks until the right administrator password is entered or Cancel is pressed; Cancel works
 * through its designer-set DialogResult alone, with no handler.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

/// <summary>
/// Asks for the administrator password at start. OK closes the dialog only when the password's
/// hash equals FormMain.settings.sPwdHash; a wrong password shows the hint instead. bChangePwd
/// tells the caller that the user asked to change the password.
/// </summary>
public class FormLogin : System.Windows.Forms.Form
{
	private System.Windows.Forms.Label label1;
	private System.Windows.Forms.TextBox textBox1;
	private System.Windows.Forms.Label label2;
	private System.Windows.Forms.CheckBox checkBox1;
	private System.Windows.Forms.Button button1;
	private System.Windows.Forms.Button button2;

	public bool bChangePwd = false;

	public FormLogin()
	{
		InitializeComponent();
	}

	#region Windows Form Designer generated code
	private void InitializeComponent()
	{
		this.label1 = new System.Windows.Forms.Label();
		this.textBox1 = new System.Windows.Forms.TextBox();
		this.label2 = new System.Windows.Forms.Label();
		this.checkBox1 = new System.Windows.Forms.CheckBox();
		this.button1 = new System.Windows.Forms.Button();
		this.button2 = new System.Windows.Forms.Button();
		this.SuspendLayout();
		// 
		// label1
		// 
		this.label1.Location = new System.Drawing.Point(16, 19);
		this.label1.Name = "label1";
		this.label1.Size = new System.Drawing.Size(117, 24);
		this.label1.TabIndex = 0;
		this.label1.Text = "Admin password:";
		// 
		// textBox1
		// 
		this.textBox1.Location = new System.Drawing.Point(135, 16);
		this.textBox1.Name = "textBox1";
		this.textBox1.PasswordChar = '*';
		this.textBox1.Size = new System.Drawing.Size(216, 20);
		this.textBox1.TabIndex = 1;
		// 
		// label2
		// 
		this.label2.ForeColor = System.Drawing.Color.DarkRed;
		this.label2.Location = new System.Drawing.Point(16, 45);
		this.label2.Name = "label2";
		this.label2.Size = new System.Drawing.Size(335, 24);
		this.label2.TabIndex = 2;
		this.label2.Visible = false;
		// 
		// checkBox1
		// 
		this.checkBox1.Location = new System.Drawing.Point(135, 72);
		this.checkBox1.Name = "checkBox1";
		this.checkBox1.Size = new System.Drawing.Size(216, 24);
		this.checkBox1.TabIndex = 3;
		this.checkBox1.Text = "Change password";
		// 
		// button1
		// 
		this.button1.FlatStyle = System.Windows.Forms.FlatStyle.System;
		this.button1.Location = new System.Drawing.Point(84, 108);
		this.button1.Name = "button1";
		this.button1.Size = new System.Drawing.Size(75, 23);
		this.button1.TabIndex = 4;
		this.button1.Text = "&OK";
		this.button1.Click += new System.EventHandler(this.button1_Click);
		// 
		// button2
		// 
		this.button2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
		this.button2.FlatStyle = System.Windows.Forms.FlatStyle.System;
		this.button2.Location = new System.Drawing.Point(209, 108);
		this.button2.Name = "button2";
		this.button2.Size = new System.Drawing.Size(75, 23);
		this.button2.TabIndex = 5;
		this.button2.Text = "&Cancel";
		// 
		// FormLogin
		// 
		this.AcceptButton = this.button1;
		this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
		this.BackColor = System.Drawing.Color.Khaki;
		this.CancelButton = this.button2;
		this.ClientSize = new System.Drawing.Size(372, 148);
		this.Controls.Add(this.button2);
		this.Controls.Add(this.button1);
		this.Controls.Add(this.checkBox1);
		this.Controls.Add(this.label2);
		this.Controls.Add(this.textBox1);
		this.Controls.Add(this.label1);
		this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
		this.MaximizeBox = false;
		this.MinimizeBox = false;
		this.Name = "FormLogin";
		this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
		this.Text = "Ralvavan Account Management login";
		this.ResumeLayout(false);
		this.PerformLayout();
	}
	#endregion

	/// <summary>
	/// The trimmed entry is hashed and compared; on mismatch the form stays open with the hint
	/// shown and the text selected, so bChangePwd is set only after a match.
	/// </summary>
	private void button1_Click(object sender, System.EventArgs e)
	{
		if (FormAdd.MD5Hash2(textBox1.Text.Trim()) != FormMain.settings.sPwdHash)
		{
			label2.Text = "Wrong password. Hint: " + FormMain.settings.sPwdHint;
			label2.Visible = true;
			textBox1.SelectAll();
			textBox1.Focus();
			return;
		}
		bChangePwd = checkBox1.Checked;
		this.DialogResult = DialogResult.OK;
		this.Close();
	}
}
