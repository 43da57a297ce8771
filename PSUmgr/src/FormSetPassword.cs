/*
 * Sets a new administrator password: the OK handler requires a non-empty password that matches its
 * confirmation, then replaces the shared settings hash and hint; Cancel leaves both untouched.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

/// <summary>
/// Asks for the administrator password of the account management (twice) and its hint. OK stores
/// the password's hash (FormAdd.MD5Hash2, the hash of the suite's passwords) in
/// FormMain.settings.sPwdHash and the hint in sPwdHint; the caller writes both to Parameters.
/// </summary>
public class FormSetPassword : System.Windows.Forms.Form
{
	private System.Windows.Forms.Label label1;
	private System.Windows.Forms.TextBox textBox1;
	private System.Windows.Forms.Label label2;
	private System.Windows.Forms.TextBox textBox2;
	private System.Windows.Forms.Label label3;
	private System.Windows.Forms.TextBox textBox3;
	private System.Windows.Forms.Button button1;
	private System.Windows.Forms.Button button2;

	public FormSetPassword()
	{
		InitializeComponent();
	}

	#region Windows Form Designer generated code
	private void InitializeComponent()
	{
		this.label1 = new System.Windows.Forms.Label();
		this.textBox1 = new System.Windows.Forms.TextBox();
		this.label2 = new System.Windows.Forms.Label();
		this.textBox2 = new System.Windows.Forms.TextBox();
		this.label3 = new System.Windows.Forms.Label();
		this.textBox3 = new System.Windows.Forms.TextBox();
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
		this.label2.Location = new System.Drawing.Point(16, 45);
		this.label2.Name = "label2";
		this.label2.Size = new System.Drawing.Size(117, 24);
		this.label2.TabIndex = 2;
		this.label2.Text = "Confirm password:";
		// 
		// textBox2
		// 
		this.textBox2.Location = new System.Drawing.Point(135, 42);
		this.textBox2.Name = "textBox2";
		this.textBox2.PasswordChar = '*';
		this.textBox2.Size = new System.Drawing.Size(216, 20);
		this.textBox2.TabIndex = 3;
		// 
		// label3
		// 
		this.label3.Location = new System.Drawing.Point(16, 71);
		this.label3.Name = "label3";
		this.label3.Size = new System.Drawing.Size(117, 24);
		this.label3.TabIndex = 4;
		this.label3.Text = "Password hint:";
		// 
		// textBox3
		// 
		this.textBox3.Location = new System.Drawing.Point(135, 68);
		this.textBox3.MaxLength = 50;
		this.textBox3.Name = "textBox3";
		this.textBox3.Size = new System.Drawing.Size(216, 20);
		this.textBox3.TabIndex = 5;
		// 
		// button1
		// 
		this.button1.FlatStyle = System.Windows.Forms.FlatStyle.System;
		this.button1.Location = new System.Drawing.Point(84, 108);
		this.button1.Name = "button1";
		this.button1.Size = new System.Drawing.Size(75, 23);
		this.button1.TabIndex = 6;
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
		this.button2.TabIndex = 7;
		this.button2.Text = "&Cancel";
		// 
		// FormSetPassword
		// 
		this.AcceptButton = this.button1;
		this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
		this.BackColor = System.Drawing.Color.Khaki;
		this.CancelButton = this.button2;
		this.ClientSize = new System.Drawing.Size(372, 148);
		this.Controls.Add(this.button2);
		this.Controls.Add(this.button1);
		this.Controls.Add(this.textBox3);
		this.Controls.Add(this.label3);
		this.Controls.Add(this.textBox2);
		this.Controls.Add(this.label2);
		this.Controls.Add(this.textBox1);
		this.Controls.Add(this.label1);
		this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
		this.MaximizeBox = false;
		this.MinimizeBox = false;
		this.Name = "FormSetPassword";
		this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
		this.Text = "Ralvavan Account Management password";
		this.ResumeLayout(false);
		this.PerformLayout();
	}
	#endregion

	private void button1_Click(object sender, System.EventArgs e)
	{
		if (textBox1.Text.Trim() == String.Empty)
		{
			MessageBox.Show("Please fill password", "Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox1.Focus();
			return;
		}
		// Both entries are compared trimmed, and the trimmed text is what gets hashed below, so
		// leading or trailing spaces never become part of the password.
		if (textBox1.Text.Trim() != textBox2.Text.Trim())
		{
			MessageBox.Show("The password wasn't correctly confirmed\r\n" +
				"Please ensure that password and confirmation match exactly",
				"Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox1.Focus();
			return;
		}
		FormMain.settings.sPwdHash = FormAdd.MD5Hash2(textBox1.Text.Trim());
		// The hint may be empty; its box limits it to 50 characters.
		FormMain.settings.sPwdHint = textBox3.Text.Trim();
		this.DialogResult = DialogResult.OK;
		this.Close();
	}
}
