/*
 * Edits one UserTable row: FormEdit_Load copies the caller's public fields into the boxes, and the
 * OK handler validates them, calls CheckEmail when the e-mail changed and UpdateUser when anything
 * changed. Both database methods open their own connection from ConnectionString, select the
 * PCSECRETARY database first, and report errors through FormMain.ErrorMessage instead of throwing.
 */
#region -- Using directives --

using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.ComponentModel;

#endregion
/// <summary>
/// Changes an account of UserTable: the caller sets iUID, sEmail, sFirstName, sLastName and
/// sPassword (a marker that stands for "unchanged"); OK writes the changed e-mail and names, and
/// the password hash only when the password was changed, and sets bNeedUpdate.
/// </summary>
public class FormEdit : System.Windows.Forms.Form
{
	/// <summary>
	/// textBox1 holds the e-mail, textBox2 the first name and textBox3 the last name; label3, not
	/// label1, sits beside textBox1.
	/// </summary>
	private System.Windows.Forms.Label label1;
	private System.Windows.Forms.TextBox textBox1;
	private System.Windows.Forms.Label label2;
	private System.Windows.Forms.TextBox textBox2;
	private System.Windows.Forms.Label label3;
	private System.Windows.Forms.TextBox textBox3;
	private System.Windows.Forms.Button button1;
	private System.Windows.Forms.Button button2;
	public string sEmail = "";
	public string sFirstName = "";
	public string sLastName = "";
	public string sPassword = "";
	/// <summary>
	/// Row key that UpdateUser changes and CheckEmail excludes; it stays -1 until the caller sets
	/// it.
	/// </summary>
	public Int64 iUID = -1;
	public bool bNeedUpdate = false;
	private System.Windows.Forms.Label label4;
	private System.Windows.Forms.TextBox textBox4;
	private System.Windows.Forms.Label label5;
	private System.Windows.Forms.TextBox textBox5;
	private System.Windows.Forms.ToolTip toolTip1;
	private System.ComponentModel.IContainer components;
	private Label label6;

	public FormEdit()
	{
		InitializeComponent();
	}

	protected override void Dispose( bool disposing )
	{
		if( disposing )
		{
			if(components != null)
			{
				components.Dispose();
			}
		}
		base.Dispose( disposing );
	}

	#region Windows Form Designer generated code
	private void InitializeComponent()
	{
		this.components = new System.ComponentModel.Container();
		this.label1 = new System.Windows.Forms.Label();
		this.textBox1 = new System.Windows.Forms.TextBox();
		this.label2 = new System.Windows.Forms.Label();
		this.textBox2 = new System.Windows.Forms.TextBox();
		this.label3 = new System.Windows.Forms.Label();
		this.textBox3 = new System.Windows.Forms.TextBox();
		this.button1 = new System.Windows.Forms.Button();
		this.button2 = new System.Windows.Forms.Button();
		this.label4 = new System.Windows.Forms.Label();
		this.textBox4 = new System.Windows.Forms.TextBox();
		this.label5 = new System.Windows.Forms.Label();
		this.textBox5 = new System.Windows.Forms.TextBox();
		this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
		this.label6 = new System.Windows.Forms.Label();
		this.SuspendLayout();
		// 
		// label1
		// 
		this.label1.Location = new System.Drawing.Point(16, 83);
		this.label1.Name = "label1";
		this.label1.Size = new System.Drawing.Size(88, 24);
		this.label1.TabIndex = 0;
		this.label1.Text = "First name:";
		// 
		// textBox1
		// 
		this.textBox1.Location = new System.Drawing.Point(135, 57);
		this.textBox1.Name = "textBox1";
		this.textBox1.Size = new System.Drawing.Size(216, 20);
		this.textBox1.TabIndex = 1;
		this.textBox1.Text = "textBox1";
		this.toolTip1.SetToolTip(this.textBox1, "User e-mail");
		// 
		// label2
		// 
		this.label2.Location = new System.Drawing.Point(16, 107);
		this.label2.Name = "label2";
		this.label2.Size = new System.Drawing.Size(80, 24);
		this.label2.TabIndex = 2;
		this.label2.Text = "Last Name:";
		// 
		// textBox2
		// 
		this.textBox2.Location = new System.Drawing.Point(135, 83);
		this.textBox2.Name = "textBox2";
		this.textBox2.Size = new System.Drawing.Size(216, 20);
		this.textBox2.TabIndex = 3;
		this.textBox2.Text = "textBox2";
		this.toolTip1.SetToolTip(this.textBox2, "User first name");
		// 
		// label3
		// 
		this.label3.Location = new System.Drawing.Point(16, 59);
		this.label3.Name = "label3";
		this.label3.Size = new System.Drawing.Size(117, 24);
		this.label3.TabIndex = 4;
		this.label3.Text = "E-mail or nickname:";
		// 
		// textBox3
		// 
		this.textBox3.Location = new System.Drawing.Point(135, 107);
		this.textBox3.Name = "textBox3";
		this.textBox3.Size = new System.Drawing.Size(216, 20);
		this.textBox3.TabIndex = 5;
		this.textBox3.Text = "textBox3";
		this.toolTip1.SetToolTip(this.textBox3, "User last name");
		// 
		// button1
		// 
		this.button1.FlatStyle = System.Windows.Forms.FlatStyle.System;
		this.button1.Location = new System.Drawing.Point(84, 203);
		this.button1.Name = "button1";
		this.button1.Size = new System.Drawing.Size(75, 23);
		this.button1.TabIndex = 9;
		this.button1.Text = "&OK";
		this.toolTip1.SetToolTip(this.button1, "Save changes and exit");
		this.button1.Click += new System.EventHandler(this.button1_Click);
		// 
		// button2
		// 
		this.button2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
		this.button2.FlatStyle = System.Windows.Forms.FlatStyle.System;
		this.button2.Location = new System.Drawing.Point(209, 203);
		this.button2.Name = "button2";
		this.button2.Size = new System.Drawing.Size(75, 23);
		this.button2.TabIndex = 11;
		this.button2.Text = "&Cancel";
		this.toolTip1.SetToolTip(this.button2, "Exit without saving");
		this.button2.Click += new System.EventHandler(this.button2_Click);
		// 
		// label4
		// 
		this.label4.Location = new System.Drawing.Point(16, 142);
		this.label4.Name = "label4";
		this.label4.Size = new System.Drawing.Size(80, 24);
		this.label4.TabIndex = 8;
		this.label4.Text = "Password:";
		// 
		// textBox4
		// 
		this.textBox4.Location = new System.Drawing.Point(135, 139);
		this.textBox4.Name = "textBox4";
		this.textBox4.PasswordChar = '*';
		this.textBox4.Size = new System.Drawing.Size(216, 20);
		this.textBox4.TabIndex = 6;
		this.textBox4.Text = "textBox4";
		this.toolTip1.SetToolTip(this.textBox4, "User password");
		// 
		// label5
		// 
		this.label5.Location = new System.Drawing.Point(16, 167);
		this.label5.Name = "label5";
		this.label5.Size = new System.Drawing.Size(104, 24);
		this.label5.TabIndex = 10;
		this.label5.Text = "Confirm password:";
		// 
		// textBox5
		// 
		this.textBox5.Location = new System.Drawing.Point(135, 163);
		this.textBox5.Name = "textBox5";
		this.textBox5.PasswordChar = '*';
		this.textBox5.Size = new System.Drawing.Size(216, 20);
		this.textBox5.TabIndex = 7;
		this.textBox5.Text = "textBox5";
		this.toolTip1.SetToolTip(this.textBox5, "Confirm user password");
		// 
		// label6
		// 
		this.label6.AutoSize = true;
		this.label6.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
		this.label6.Location = new System.Drawing.Point(16, 18);
		this.label6.Name = "label6";
		this.label6.Size = new System.Drawing.Size(199, 13);
		this.label6.TabIndex = 12;
		this.label6.Text = "You are about to change an account:";
		// 
		// FormEdit
		// 
		this.AcceptButton = this.button1;
		this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
		this.BackColor = System.Drawing.Color.Khaki;
		this.CancelButton = this.button2;
		this.ClientSize = new System.Drawing.Size(396, 252);
		this.Controls.Add(this.label6);
		this.Controls.Add(this.textBox5);
		this.Controls.Add(this.label5);
		this.Controls.Add(this.textBox4);
		this.Controls.Add(this.label4);
		this.Controls.Add(this.button2);
		this.Controls.Add(this.button1);
		this.Controls.Add(this.textBox3);
		this.Controls.Add(this.label3);
		this.Controls.Add(this.textBox2);
		this.Controls.Add(this.label2);
		this.Controls.Add(this.textBox1);
		this.Controls.Add(this.label1);
		this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
		this.Name = "FormEdit";
		this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
		this.Text = "Edit a Ralvavan account";
		this.Load += new System.EventHandler(this.FormEdit_Load);
		this.ResumeLayout(false);
		this.PerformLayout();

	}
	#endregion

	/// <summary>
	/// Runs on load, so the public fields must be set before the form is shown; the password marker
	/// fills both boxes so an untouched password passes the confirmation check.
	/// </summary>
	private void FormEdit_Load(object sender, System.EventArgs e)
	{
		textBox1.Text = sEmail;
		textBox2.Text = sFirstName;
		textBox3.Text = sLastName;
		textBox4.Text = sPassword;
		textBox5.Text = sPassword;
	}

	private string ConnectionString()
	{
		return "packet size=4096;integrated security=SSPI;persist security info=True;data source=\"" +
			FormMain.settings.sSQLPath + "\";";
	}

	/// <summary>
	/// Counts other accounts that use this e-mail, excluding iUID so the account's own row never
	/// clashes; on any error it reports the message and returns -1.
	/// </summary>
	private int CheckEmail(string email)
	{
		using (SqlConnection ns = new SqlConnection(ConnectionString()))
		{
			try
			{
				ns.Open();
				// USE runs as its own command on the open connection, so the next query on that
				// connection runs in that database.
				using (SqlCommand sqlLookUp = new SqlCommand("	USE PCSECRETARY	", ns))
				{
					sqlLookUp.ExecuteNonQuery();
				}
				using (SqlCommand sqlc = new SqlCommand("	SELECT COUNT(*) FROM UserTable with (nolock) WHERE Email = @pEmail AND UserID <> @pUID	", ns))
				{
					sqlc.Parameters.Add("@pEmail", SqlDbType.NVarChar, 100).Value = email;
					sqlc.Parameters.Add("@pUID", SqlDbType.BigInt).Value = iUID;
					return (int) sqlc.ExecuteScalar();
				}
			}
			catch (Exception ex)
			{
				FormMain.ErrorMessage("CheckEmail", ex.Message);
				return -1;
			}
		}
	}

	private bool UpdateUser(string email, string firstname, string lastname, string hashedpwd)
	{
		// With hashedpwd null the SET list ends at LastName and the stored password stays as it
		// is; otherwise Password is added, and its parameter below follows the same test.
		string sCommand = "	UPDATE UserTable SET Email = @pEmail, FirstName = @pFirstName, LastName = @pLastName" +
			(hashedpwd != null ? ", Password = @pPassword" : "") + " WHERE UserID = @pUID";
		using (SqlConnection ns = new SqlConnection(ConnectionString()))
		{
			try
			{
				this.Cursor = Cursors.WaitCursor;
				ns.Open();
				using (SqlCommand sqlLookUp = new SqlCommand("	USE PCSECRETARY	", ns))
				{
					sqlLookUp.ExecuteNonQuery();
				}
				using (SqlCommand sqlc = new SqlCommand(sCommand, ns))
				{
					sqlc.Parameters.Add("@pEmail", SqlDbType.NVarChar, 100).Value = email;
					sqlc.Parameters.Add("@pFirstName", SqlDbType.NVarChar, 100).Value = firstname;
					sqlc.Parameters.Add("@pLastName", SqlDbType.NVarChar, 100).Value = lastname;
					if (hashedpwd != null)
						sqlc.Parameters.Add("@pPassword", SqlDbType.NVarChar, 50).Value = hashedpwd;
					sqlc.Parameters.Add("@pUID", SqlDbType.BigInt).Value = iUID;
					sqlc.ExecuteNonQuery();
				}
				// True means no exception was thrown; the number of rows affected is not checked,
				// and the finally restores the cursor either way.
				return true;
			}
			catch (Exception ex)
			{
				FormMain.ErrorMessage("UpdateUser", ex.Message);
				return false;
			}
			finally
			{
				this.Cursor = Cursors.Default;
			}
		}
	}

	private void button1_Click(object sender, System.EventArgs e)
	{
		if (textBox1.Text.Trim() == String.Empty)
		{
			MessageBox.Show("Please fill e-mail", "Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox1.Focus();
			return;
		}
		// The lookup runs only when the trimmed e-mail differs from the one that was loaded.
		if (textBox1.Text.Trim() != sEmail && CheckEmail(textBox1.Text.Trim()) > 0)
		{
			MessageBox.Show("User with e-mail '" + textBox1.Text.Trim() + "' already exists!",
				"Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox1.Focus();
			return;
		}
		if (textBox2.Text.Trim() == String.Empty)
		{
			MessageBox.Show("Please fill first name", "Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox2.Focus();
			return;
		}
		if (textBox3.Text.Trim() == String.Empty)
		{
			MessageBox.Show("Please fill last name", "Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox3.Focus();
			return;
		}
		if (textBox4.Text.Trim() == String.Empty)
		{
			MessageBox.Show("Please fill password", "Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox4.Focus();
			return;
		}
		if (textBox4.Text.Trim() != textBox5.Text.Trim())
		{
			MessageBox.Show("The password wasn't correctly confirmed\r\n" +
				"Please ensure that password and confirmation match exactly",
				"Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox4.Focus();
			return;
		}
		// The marker in sPassword stands for the unchanged password.
		string hashedpwd = (textBox4.Text == sPassword) ? null : FormAdd.MD5Hash2(textBox4.Text.Trim());
		// The untrimmed text is compared with the marker, but a new password is hashed trimmed.
		// Example: editing only the first name gives hashedpwd null and bNeedUpdate true, so the
		// UPDATE leaves out Password.
		bNeedUpdate = hashedpwd != null || textBox1.Text.Trim() != sEmail ||
			textBox2.Text.Trim() != sFirstName || textBox3.Text.Trim() != sLastName;
		if (bNeedUpdate)
		{
			// bNeedUpdate becomes the result of the write, and the fields are refreshed only after
			// a successful write.
			bNeedUpdate = UpdateUser(textBox1.Text.Trim(), textBox2.Text.Trim(), textBox3.Text.Trim(), hashedpwd);
			if (bNeedUpdate)
			{
				sEmail		= textBox1.Text.Trim();
				sFirstName	= textBox2.Text.Trim();
				sLastName	= textBox3.Text.Trim();
			}
		}
		// OK is returned even when nothing changed or the write failed, so the caller must read
		// bNeedUpdate.
		this.DialogResult = DialogResult.OK;
		this.Close();
	}

	private void button2_Click(object sender, System.EventArgs e)
	{
		this.DialogResult = DialogResult.Cancel;
		this.Close();
	}
}
