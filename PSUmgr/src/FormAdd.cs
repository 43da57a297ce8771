/*
 * A dialog that adds an account by first checking the entered fields, then rejecting an e-mail
 * already present in UserTable of the PCSECRETARY database. It stores the user with an MD5 hex
 * password and two random tokens. It then creates a database named FormMain.sPicture followed by
 * the new identity and runs the sCreateDatabase script in it. EnumDatabases, which is public and
 * static, lists the server's databases that hold files whose names start with FormMain.sPicture;
 * here it is used to skip creating a database that already exists. Each SQL method opens its own
 * SqlConnection with Windows authentication to FormMain.settings.sSQLPath.
 */
#region -- Using directives --

using System;
using System.IO;
using System.Data;
using System.Text;
using System.Drawing;
using System.Windows.Forms;
using System.Collections;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Data.SqlClient;
using System.ComponentModel;

#endregion
public class FormAdd : System.Windows.Forms.Form
{
	private System.Windows.Forms.Label label1;
	private System.Windows.Forms.TextBox textBox1;
	private System.Windows.Forms.Label label2;
	private System.Windows.Forms.TextBox textBox2;
	private System.Windows.Forms.Label label3;
	private System.Windows.Forms.TextBox textBox3;
	private System.Windows.Forms.Button button1;
	private System.Windows.Forms.Button button2;
	/// <summary>
	/// These four are set only when CreateUser returned a value above 0; otherwise they keep their
	/// empty starting values.
	/// </summary>
	public string sEmail = "";
	public string sFirstName = "";
	public string sLastName = "";
	public string sPassword = "";
	/// <summary>
	/// Holds -1 until OK is pressed, then whatever CreateUser returned: the new user id, or -1 on
	/// failure.
	/// </summary>
	public Int64 iUID = -1;
	private System.Windows.Forms.Label label4;
	private System.Windows.Forms.TextBox textBox4;
	private System.Windows.Forms.Label label5;
	private System.Windows.Forms.TextBox textBox5;
	private System.Windows.Forms.ToolTip toolTip1;
	private System.ComponentModel.IContainer components;
	private Label label6;
	



	/// <summary>
	/// Script run in the new database by CreateUser. Lines are gathered until a line that reads
	/// "go" in any case after trimming, and then the gathered lines are sent as one batch, because
	/// GO separates batches for client tools and is not a statement the server runs.
	/// %%COMPUTERNAME%% is replaced by Environment.MachineName. Text placed after the final GO
	/// would never be sent. The batches grant logins and database access, create the tables, a
	/// function that joins a GlobalID's keywords in Seq order from 1, two views and a procedure.
	/// </summary>
	string[] sCreateDatabase = new String[]
	{
		"EXEC sp_grantlogin 'NT AUTHORITY\\NETWORK SERVICE'"
		,"GO"
		,"exec sp_grantlogin '%%COMPUTERNAME%%\\IIS_WPG'"
		,"go"
		,"EXEC sp_grantlogin '%%COMPUTERNAME%%\\ASPNET'"
		,"go"
		,"EXEC sp_grantlogin '%%COMPUTERNAME%%\\IUSR_%%COMPUTERNAME%%'"
		,"go"
		,"EXEC sp_grantlogin '%%COMPUTERNAME%%\\IWAM_%%COMPUTERNAME%%'"
		,"go"
		,"exec sp_grantdbaccess 'NT AUTHORITY\\NETWORK SERVICE'"
		,"GO"
		,"exec sp_grantdbaccess '%%COMPUTERNAME%%\\IIS_WPG'"
		,"go"
		,"exec sp_grantdbaccess '%%COMPUTERNAME%%\\ASPNET'"
		,"go"
		,"EXEC sp_grantdbaccess '%%COMPUTERNAME%%\\IUSR_%%COMPUTERNAME%%'"
		,"go"
		,"EXEC sp_grantdbaccess '%%COMPUTERNAME%%\\IWAM_%%COMPUTERNAME%%'"
		,"go"
		,"CREATE TABLE [dbo].[WebPage] ("
		,"	[LocalID] [bigint] IDENTITY (1, 1) NOT NULL "
		,"			PRIMARY KEY CLUSTERED,"
		,"	[URL] [nvarchar] (2000)  NOT NULL ,"
		,"	[Title] [nvarchar] (500)  NOT NULL ,"
		,"	[LastAccess] [datetime] NULL ,"
		,"	[Thumbnail] [varchar] (2000)  NULL "
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [WebPage] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[Conference] ("
		,"	[GlobalID] [bigint] NULL ,"
		,"	[PresentationID] [bigint] IDENTITY (1, 1) NOT NULL"
		,"		PRIMARY KEY CLUSTERED ,"
		,"	[ConferenceTitle] [varchar] (255)  NULL ,"
		,"	[SessionTitle] [varchar] (255)  NULL ,"
		,"	[PresentationCode] [varchar] (20)  NULL ,"
		,"	[PresentationTitle] [varchar] (1000)  NULL ,"
		,"	[Abstract] [text]  NULL ,"
		,"	[Date_Time] [datetime] NULL ,"
		,"	[Place] [varchar] (500)  NULL ,"
		,"	[Authors] [varchar] (500)  NULL ,"
		,"	[Presenters] [varchar] (500)  NULL ,"
		,"	[RalvaVan] AS (convert(bit,isnull([GlobalID],0))) ,"
		,"	[Complete] AS (convert(bit,isnull((datalength([ConferenceTitle]) * datalength([SessionTitle]) * datalength([PresentationCode]) * datalength([PresentationTitle]) * datalength([Date_Time]) * convert(bit,datalength([Place])) * convert(bit,datalength([authors])) * convert(bit,datalength([Presenters])) * convert(bit,datalength([Abstract]))),0))) "
		,") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [Conference] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[EmailTable] ("
		,"	[LocalID] [bigint] IDENTITY (1, 1) NOT NULL "
		,"		PRIMARY KEY CLUSTERED,"
		,"	[EntryID] [varchar] (50)  NOT NULL ,"
		,"	[Subject] [nvarchar] (2000)  NULL ,"
		,"	[Sender] [nvarchar] (500)  NULL,"
		,"	[LastAccess] [DateTime] NULL"
		,") ON [PRIMARY]"
		,"GO"
		,"CREATE NONCLUSTERED INDEX EmailTable_Sender"
		,"	ON EmailTable(Sender)"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [EmailTable] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[FileTable] ("
		,"	[LocalId] [bigint] IDENTITY (1, 1) NOT NULL "
		,"		PRIMARY KEY CLUSTERED,"
		,"	[Description] [nvarchar] (1000)  NOT NULL ,"
		,"	[Path] [nvarchar] (1000)  NOT NULL ,"
		,"	[LastAccess] [datetime] NULL "
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [FileTable] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[FolderTable] ("
		,"	[LocalId] [bigint] IDENTITY (1, 1) NOT NULL "
		,"		PRIMARY KEY CLUSTERED,"
		,"	[Description] [nvarchar] (1000)  NOT NULL ,"
		,"	[Path] [nvarchar] (1000)  NOT NULL ,"
		,"	[LastAccess] [datetime] NULL "
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [FolderTable] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[GlobalID] ("
		,"	[GlobalID] [bigint] IDENTITY (1, 1) NOT NULL "
		,"		PRIMARY KEY CLUSTERED,"
		,"	[TrackID] [smallint] NULL ,"
		,"	[Type] [tinyint] NULL ,"
		,"	[BaseScore] [smallint] NULL ,"
		,"	[AddOnScore] [smallint] NULL ,"
		,"	[LocalID] [varchar] (50)  NULL, "
		,"	[LastAccess] [datetime] NULL "
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [GlobalID] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[KeyString] ("
		,"	[GlobalID] [bigint] NOT NULL,"
		,"	[KeywordID] [int] NOT NULL,"
		,"	[Seq] [int] NULL ,"
		,"	[LocalID] AS ([GlobalID]) "
		,") ON [PRIMARY]            "
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [KeyString] TO public"
		,"GO"
		,"CREATE NONCLUSTERED INDEX KeyString_GlobalID"
		,"   ON KeyString(KeywordID)"
		,"GO"
		,"CREATE NONCLUSTERED INDEX KeyString_KeywordID"
		,"   ON KeyString(KeywordID)"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[Keyword] ("
		,"	[Keyword] [Nvarchar] (255)  NOT NULL ,"
		,"	[KeywordID] [int] IDENTITY (1, 1) NOT NULL"
		,"		PRIMARY KEY CLUSTERED,"
		,"	[Score] [int] NULL ,"
		,"	[Letters] AS (len([Keyword])) "
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [Keyword] TO public"
		,"GO"
		,"CREATE UNIQUE NONCLUSTERED INDEX Keyword_Keyword"
		,"   ON Keyword(Keyword)"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[Network] ("
		,"	[NetworkID] [int] IDENTITY (1, 1) NOT NULL, "
		,"	[Type] [tinyint] NULL ,"
		,"	[BaseScore] [smallint] NULL ,"
		,"	[AddOnScore] [char] (10)  NULL ,"
		,"	[FromGlobalID] [bigint] NOT NULL ,"
		,"	[ToGlobalID] [bigint] NOT NULL,"
		,"	PRIMARY KEY (ToGlobalID, FromGlobalID)"
		,") ON [PRIMARY]"
		,"GO"
		,"CREATE NONCLUSTERED INDEX Network_FromGlobalID"
		,"   ON Network (FromGlobalID)"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [Network] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[NetworkType] ("
		,"	[Type] [tinyint] NOT NULL"
		,"		PRIMARY KEY CLUSTERED ,"
		,"	[Name] [varchar] (255)  NULL "
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT ON [NetworkType] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[NodeType] ("
		,"	[Type] [smallint] NOT NULL "
		,"		PRIMARY KEY CLUSTERED,"
		,"	[TypeName] [varchar] (255)  NOT NULL ,"
		,"	[MemberShip] [smallint] NULL ,"
		,"	[cssClass] [varchar] (255)  NULL "
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT ON [NodeType] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[Note] ("
		,"	[NoteId] [bigint] IDENTITY (1, 1) NOT NULL "
		,"		PRIMARY KEY CLUSTERED,"
		,"	[EntryID] AS ([NoteID]) ,"
		,"	[Description] [nvarchar] (1000)  NULL ,"
		,"	[Who] [nvarchar] (500)  NULL ,"
		,"	[NoteDate] [datetime] NULL ,"
		,"	[NotePath] [nvarchar] (1000)  NULL ,"
		,"	[FollowUpOf] [bigint] NULL ,"
		,"	[ToDo] [bit] NOT NULL DEFAULT 0,"
		,"	[LastAccess] [datetime] NULL "
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [Note] TO public"
		,"GO"
		,""
		,"CREATE TABLE [dbo].[PasteBuffer] ("
		,"	[GlobalID] [bigint] NOT NULL ,"
		,"	[LocalID] [varchar] (50)  NOT NULL ,"
		,"	[ObjectType] [int] NOT NULL ,"
		,"	[Value] [nvarchar] (3400)  NOT NULL ,"
		,"	[RalvaVanInstance] [bigint] NULL ,"
		,"	[UserName] [nvarchar] (255)  NOT NULL,"
		,"	[Selected] [bit] NOT NULL DEFAULT 1,"
		,"	PRIMARY KEY (LocalID, ObjectType, UserName)"
		,") ON [PRIMARY]"
		,"GO"
		,"GRANT SELECT, INSERT, UPDATE, DELETE ON [PasteBuffer] TO public"
		,"GO"
		,"SET QUOTED_IDENTIFIER OFF " 
		,"GO"
		,"SET ANSI_NULLS OFF " 
		,"GO"
		,""
		,"CREATE FUNCTION dbo.udf_GetKeyStringByID(@GlobalIDToFind as int)  "
		,"RETURNS nvarchar(2048)"
		,"AS"
		,"BEGIN"
		,"	declare @iseq as int"
		,"	declare @retval as nvarchar(2048)"
		,"	declare @kw as nvarchar(1000)"
		,"	set @iseq=1"
		,"	set @retval = ''"
		,"		while(exists(Select Keyword FROM Keyword INNER JOIN KeyString ON Keyword.KeywordID = KeyString.KeywordID WHERE GlobalID = @GlobalIDToFind and seq=@iseq))"
		,"		BEGIN"
		,"			Select @kw=Keyword FROM Keyword INNER JOIN KeyString "
		,"				ON Keyword.KeywordID = KeyString.KeywordID WHERE GlobalID = @GlobalIDToFind and seq=@iseq"
		,"			If(@iseq > 1)"
		,"				set @retval=@retval+' '	"
		,"			set @retval=@retval+@kw"
		,"			set @iseq=@iseq+1"
		,"		END"
		,"	return  @retval"
		,"END"
		,"GO"
		,"GRANT EXECUTE ON [udf_GetKeyStringByID] TO public"
		,"GO"
		,""
		,"SET QUOTED_IDENTIFIER OFF " 
		,"GO"
		,"SET ANSI_NULLS ON " 
		,"GO"
		,""
		,"CREATE VIEW dbo.CollectionView"
		,"AS"
		,"SELECT     N1.FromGlobalID, N1.ToGlobalID, dbo.GlobalID.LocalID, dbo.GlobalID.Type, GlobalID_1.LastAccess"
		,"FROM         dbo.Network N1 INNER JOIN"
		,"                      dbo.GlobalID ON N1.ToGlobalID = dbo.GlobalID.GlobalID INNER JOIN"
		,"                      dbo.GlobalID GlobalID_1 ON N1.FromGlobalID = GlobalID_1.GlobalID"
		,""
		,"GO"
		,"GRANT SELECT On [CollectionView] To Public"
		,"GO"
		,""
		,"CREATE VIEW dbo.KeyStringView"
		,"AS"
		,"SELECT DISTINCT GlobalID, dbo.udf_GetKeyStringByID(GlobalID) AS [Value], LocalID"
		,"FROM         dbo.KeyString"
		,"GO"
		,"GRANT SELECT On [KeyStringView] To Public"
		,"GO"
		,"SET QUOTED_IDENTIFIER OFF " 
		,"GO"
		,"SET ANSI_NULLS OFF " 
		,"GO"
		,""
		,"CREATE PROCEDURE [dbo].[sp_EmailSenderTopics] @pSender NVarchar(510) AS " 
		,"Select * From KeystringView Where GlobalID IN " 
		,"(" 
		,"	Select ToGlobalID As GlobalID From Network WHERE FromGlobalID IN " 
		,"	(" 
		,"		Select FromGlobalID from Network where ToGlobalID IN " 
		,"		(" 
		,"			SELECT     dbo.GlobalID.GlobalID As ToGlobalID" 
		,"			FROM         dbo.GlobalID INNER JOIN" 
		,"                      	dbo.EmailTable ON dbo.GlobalID.LocalID = dbo.EmailTable.LocalID AND dbo.GlobalID.Type = 11" 
		,"			WHERE     (dbo.EmailTable.Sender = @pSender)" 
		,"		)" 
		,"	)" 
		,")" 
		,"GO" 
		,""
		,"SET QUOTED_IDENTIFIER OFF " 
		,"GO"
		,"SET ANSI_NULLS OFF " 
		,"GO"
	};

	public FormAdd()
	{
		//
		// Required for Windows Form Designer support
		//
		InitializeComponent();
		// Clears the placeholder texts that InitializeComponent puts in the five boxes.
		textBox1.Text = "";
		textBox2.Text = "";
		textBox3.Text = "";
		textBox4.Text = "";
		textBox5.Text = "";
	}

	// This routine is overmarked on to the "dispose" class created by visual studio. 
	protected override void Dispose( bool disposing )
	{
		// components holds the ToolTip, so it is disposed only on an explicit Dispose and not from
		// a finalizer.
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
	/// <summary>
	/// Required method for Designer support - do not modify
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
		this.components = new System.ComponentModel.Container();
		System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormAdd));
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
		this.toolTip1.SetToolTip(this.button1, "Create user and exit");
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
		this.label6.Text = "You are about to add an account:";
		// 
		// FormAdd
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
		this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
		this.Name = "FormAdd";
		this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
		this.Text = "Add an  Ralvavan account";
		this.ResumeLayout(false);
		this.PerformLayout();

	}
	#endregion

	/// <summary>
	/// Builds a string of exactly length characters, each one picked from the 36 letters and digits
	/// by drawing a fresh 4-byte value from the cryptographic generator. A length of 0 gives an
	/// empty string.
	/// </summary>
	public string GenerateToken(int length)
	{
		string allowedChars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789";
		StringBuilder sb = new StringBuilder();
		char[] chars = allowedChars.ToCharArray();
		using (RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider())
		{
			byte[] data = new byte[4];
			for (int i = 0; i < length; i++)
			{
				rng.GetBytes(data);
				uint value = BitConverter.ToUInt32(data, 0);
				// The value modulo 36 indexes the alphabet, e.g. a value of 100 gives 100 % 36 =
				// 28, which is '2', because 'A'..'Z' take indexes 0 to 25 and '0' takes 26.
				sb.Append(chars[value % (uint)allowedChars.Length]);
			}
		}
		return sb.ToString();
	}
	/// <summary>
	/// Encodes the text as ASCII, one byte per character, so the buffer of src.Length bytes is
	/// exactly filled. It hashes those bytes with MD5 and returns the 16 hash bytes as 32 uppercase
	/// hex digits.
	/// </summary>
	public static string MD5Hash2(string src)
	{
		Encoder enc = System.Text.Encoding.ASCII.GetEncoder();
		byte[] b = new byte[src.Length];

		enc.GetBytes(src.ToCharArray(), 0, src.Length, b, 0, true);
		MD5 md5 = new MD5CryptoServiceProvider();
		byte[] computedHash = md5.ComputeHash(b);
		StringBuilder outStr = new StringBuilder(1 + computedHash.Length);
		foreach (byte h in computedHash)
		{
			// "X2" pads each byte to two digits, e.g. 0x0A becomes "0A", so the result is always
			// 32 characters long.
			outStr.Append(h.ToString("X2"));
		}
		return outStr.ToString();
	}
	/// <summary>
	/// Returns how many UserTable rows have this Email, or -1 after reporting an error. The
	/// connection is closed and the cursor restored in finally on both paths.
	/// </summary>
	private int CheckEmail(string email)
	{
		SqlConnection ns = new SqlConnection();
		const string sLookup	= "	USE PCSECRETARY	";
		string sCommand			= "	SELECT COUNT(*) FROM UserTable with (nolock) WHERE Email = @pEmail	";
		string sConnectionString =	"packet size=4096;" +
									"integrated security=SSPI;" +
									"persist security info=True;" +
									"data source=\"" + FormMain.settings.sSQLPath + "\";";
	
		ns.ConnectionString = sConnectionString;
		int iRet = 0;
		try
		{
			this.Cursor = Cursors.WaitCursor;
			// USE runs first on the same open connection, so the unqualified UserTable in the next
			// command resolves in PCSECRETARY.
			ns.Open();
			using (SqlCommand sqlLookUp = new SqlCommand(sLookup, ns))
			{
				sqlLookUp.ExecuteNonQuery();
			}
			using (SqlCommand sqlc = new SqlCommand(sCommand, ns))
			{
				SqlParameter xParm = sqlc.Parameters.Add("@pEmail",SqlDbType.NVarChar, 100);
				xParm.Direction = ParameterDirection.Input;
				xParm.Value = email;

				// COUNT(*) comes back as a boxed int, which is why the direct cast works.
				iRet = (int) sqlc.ExecuteScalar();
			}
		}
		catch (Exception ex)
		{
			// A -1 here is not above 0, so button1_Click goes on to the other checks as if the
			// e-mail were free.
			FormMain.ErrorMessage("CheckEmail", ex.Message);
			return -1;
		}
		finally
		{
			ns.Close();
			this.Cursor = Cursors.Default;
		}
		return iRet;
	}
	/// <summary>
	/// Inserts the user and reads its identity. It then creates and fills the database
	/// FormMain.sPicture + uid, unless EnumDatabases already lists that database. Returns the uid,
	/// or -1 when a step outside the script batches throws; the inserted user row is not removed in
	/// that case.
	/// </summary>
	private Int64 CreateUser( string email, string firstname, string lastname, string hashedpwd)
	{
		SqlConnection ns = new SqlConnection();
		const string sLookup	= "	USE PCSECRETARY	";
		string sCommand			= "	INSERT INTO UserTable" +
									"(FirstName, LastName, Email, Password, Status, TOKEN, SecretToken) " +
									"	VALUES(@pFirstName, @pLastName, @pEmail, @pPassword, 2147483647, @PToken, @pSecretToken)";

		string sConnectionString =	"packet size=4096;" +
									"integrated security=SSPI;" +
									"persist security info=True;" +
									"data source=\"" + FormMain.settings.sSQLPath + "\";";
	
		ns.ConnectionString = sConnectionString;
		Int64 iRet = 0;
		Int64 uid	= 0;
		SqlParameter xParm;
		try
		{
			this.Cursor = Cursors.WaitCursor;
			ns.Open();
			using (SqlCommand sqlLookUp = new SqlCommand(sLookup, ns))
			{
				sqlLookUp.ExecuteNonQuery();
			}
			using (SqlCommand sqlc = new SqlCommand(sCommand, ns))
			{
				xParm = sqlc.Parameters.Add("@pFirstName",SqlDbType.NVarChar, 100);
				xParm.Direction = ParameterDirection.Input;
				xParm.Value = firstname;

				xParm = sqlc.Parameters.Add("@pLastName",SqlDbType.NVarChar, 100);
				xParm.Direction = ParameterDirection.Input;
				xParm.Value = lastname;

				xParm = sqlc.Parameters.Add("@pEmail",SqlDbType.NVarChar, 100);
				xParm.Direction = ParameterDirection.Input;
				xParm.Value = email;

				xParm = sqlc.Parameters.Add("@pPassword",SqlDbType.NVarChar, 50);
				xParm.Direction = ParameterDirection.Input;
				xParm.Value = hashedpwd;

				xParm = sqlc.Parameters.Add("@pToken",SqlDbType.NVarChar, 50);
				xParm.Direction = ParameterDirection.Input;
				// Both tokens are 20 characters long, under the 50-character parameter size, and
				// each comes from its own GenerateToken call.
				xParm.Value = GenerateToken(20);

				xParm = sqlc.Parameters.Add("@pSecretToken",SqlDbType.NVarChar, 50);
				xParm.Direction = ParameterDirection.Input;
				xParm.Value = GenerateToken(20);

				sqlc.ExecuteNonQuery();
			}
			// Get UID and dabatase name
			using (SqlCommand sqlc = new SqlCommand("SELECT @@IDENTITY", ns))
			{
				// SELECT @@IDENTITY on this same connection returns the last identity value the
				// connection generated, which is the row just inserted.
				string sid = sqlc.ExecuteScalar().ToString();
				uid = Convert.ToInt64(sid);
			}
			// The name is sPicture followed by the decimal uid, e.g. uid 42 gives sPicture + "42".
			string database = FormMain.sPicture + uid.ToString();

			ArrayList dbnames = new ArrayList();
			// EnumDatabases returns -1 on error and 0 when nothing matches; both cases fall
			// through to CREATE DATABASE.
			if (EnumDatabases(ref dbnames) > 0) //all right
			{
				int n = 0;
				int nResult = -1;
				foreach (DBase row in dbnames)
				{
					// Only the listed name is lower-cased, so a match also needs database itself
					// to be lower case.
					if (row.Database.ToLower() == database)
					{
						nResult = n;
						break;
					}
					n++;
				}
				if (nResult != -1)
				{
					iRet = uid;
					// This return inside try still runs the finally block, which closes the
					// connection and resets the cursor.
					return iRet;
				}
			}

			// The name is joined into the statement text because a database name cannot be passed
			// as a parameter.
			using (SqlCommand sqlUseM = new SqlCommand("	CREATE DATABASE " + database, ns))
			{
					sqlUseM.ExecuteNonQuery();
			}
			// Switches this connection to the new database, so every script batch that follows
			// creates its objects there.
			using (SqlCommand sqlUseU = new SqlCommand("	USE " + database, ns))
			{
					sqlUseU.ExecuteNonQuery();
			}
			string xcrea = "";
			foreach(string ll in sCreateDatabase)
			{
				// Lines are joined with "\n" until a GO line. For example, the first two elements
				// send "EXEC sp_grantlogin 'NT AUTHORITY\NETWORK SERVICE'\n" as one batch. Empty
				// elements stay in the text as blank lines.
				if (ll.ToLower().Trim()!="go")
					xcrea = xcrea + ll.Replace("%%COMPUTERNAME%%", Environment.MachineName) + "\n";
				else
				{
					// A failing batch is only logged as a warning and the script goes on, so one
					// failed grant does not stop the tables that follow from being created.
					try
					{
						using (SqlCommand sqlc = new SqlCommand(xcrea, ns))
						{
							sqlc.ExecuteNonQuery();
						}
					}
					catch(Exception ex)
					{
						Logger.Instance.Write(LogEventType.Warning, "CreateUser: " + ex.Message);
					}
					// The buffer is emptied after every GO, whether or not the batch succeeded.
					xcrea = "";
				}
			}
			iRet = uid;
		}
			catch (Exception ex)
		{
			FormMain.ErrorMessage("CreateUser", ex.Message);
			return -1;
		}
		finally
		{
			ns.Close();
			this.Cursor = Cursors.Default;
		}
		return iRet;
	}
	/// <summary>
	/// Clears RalvavanDb and lists the server's databases with sp_databases. For each database it
	/// switches the connection with USE and reads sp_helpfile. A database is added once if any of
	/// its files has a name longer than FormMain.nPicture whose first nPicture characters equal
	/// FormMain.sPicture. Returns the count added, or -1 after reporting an error; in that case
	/// RalvavanDb may still hold the databases matched before the failure.
	/// </summary>
	public static int EnumDatabases( ref ArrayList RalvavanDb)
	{
		SqlConnection ns = new SqlConnection();
		const string sSQLCommand = "exec sp_databases";
		string sConnectionString =	"packet size=4096;" +
									"integrated security=SSPI;" +
									"persist security info=True;" +
									"data source=\"" + FormMain.settings.sSQLPath + "\";";
	
		ns.ConnectionString = sConnectionString;
		// The names are collected first and the reader closed, because without multiple active
		// result sets a connection cannot run USE while a reader on it is open.
		ArrayList xDbList = new ArrayList();
		RalvavanDb.Clear();
		try
		{
			ns.Open();
			using (SqlCommand sqlc = new SqlCommand(sSQLCommand, ns))
			{
				using (SqlDataReader rdr = sqlc.ExecuteReader())
				{
					while (rdr.Read())
					{
						DBase dbb = new DBase();
						dbb.Database		= rdr.GetString(0);
						xDbList.Add(dbb);
					}
					rdr.Close();
				}
			}
			//loop threw each database
			foreach(DBase dbx in xDbList)
			{
				using (SqlCommand sqlUse = new SqlCommand("use " + dbx.Database, ns))
				{
					sqlUse.ExecuteNonQuery();
				}

				using (SqlCommand sqlc = new SqlCommand("exec sp_helpfile", ns))
				{
					SqlDataReader rdr = null;
					bool bAdd = false;
					DBase newdb = null;
					rdr = sqlc.ExecuteReader();
					while (rdr.Read())
					{
						// In sp_helpfile rows, column 2 is the physical file name, 4 the size text
						// and 7 the usage text ("data only" or "log only").
						string name			= rdr.GetString(2);
						string size			= rdr.GetString(4);
						string group		= rdr.GetString(7);

						name		= name.Trim();
						group		= group.Trim();
								
						string FileName	= Path.GetFileName(name);
						// For example, with nPicture 3 and "C:\data\abc12.mdf", FileName is
						// "abc12.mdf" and "abc" is compared case-sensitively with sPicture.
						if (FileName.Length > FormMain.nPicture)
						{
							string xPicture = FileName.Substring(0, FormMain.nPicture);
							if (xPicture == FormMain.sPicture)
							{
								if (!bAdd)
								{
									newdb = new DBase();
									newdb.Database = dbx.Database;
									bAdd = true;
								}
								DBFile xFile = new DBFile();
								// Any usage text other than "data only" marks the file as a log.
								xFile.IsLogfile = (group == "data only") ? false : true;
								xFile.FileName	= name;
								xFile.FileSize	= 0;
								string ptrn = " ,.:";
								char[] splitter = ptrn.ToCharArray();
								// A size such as "1024 KB" splits on space, comma, dot or colon,
								// so achInfo[0] is "1024"; text that does not parse as a number
								// leaves 0.
								string[] achInfo = size.Split(splitter);
								if (achInfo.Length > 0) 
								{
									try 
									{
										xFile.FileSize	= Convert.ToInt64(achInfo[0]);
									} 
									catch (Exception) 
									{
										xFile.FileSize	= 0;
									}
								}
								newdb.Files.Add(xFile);
							}
						}
					}
					rdr.Close();
					// newdb exists only once a matching file has set bAdd, so databases without
					// such a file are left out.
					if (bAdd) RalvavanDb.Add(newdb);
				}
			}
			xDbList.Clear();
		}
		catch (Exception ex)
		{
			FormMain.ErrorMessage("EnumDatabases", ex.Message);
			return -1;
		}
		finally
		{
			ns.Close();
		}
		return RalvavanDb.Count;
	}
	/// <summary>
	/// Checks the boxes in this order and stops at the first failure, showing a message and
	/// focusing that box: e-mail filled, e-mail unused, first name, last name, password,
	/// confirmation, and finally both passwords equal after trimming.
	/// </summary>
	private void button1_Click(object sender, System.EventArgs e)
	{
		if (textBox1.Text.Trim() == String.Empty)
		{
			MessageBox.Show("Please fill e-mail", "Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox1.Focus();
			return;
		}
		if (CheckEmail(textBox1.Text.Trim()) > 0)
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
		if (textBox5.Text.Trim() == String.Empty)
		{
			MessageBox.Show("Please fill password", "Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			textBox5.Focus();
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
		// The password is trimmed before hashing, so leading or trailing spaces typed in the box
		// are not part of the stored hash.
		string hashedpwd = MD5Hash2(textBox4.Text.Trim());
		iUID = CreateUser(
			textBox1.Text.Trim(),
			textBox2.Text.Trim(),
			textBox3.Text.Trim(),
			hashedpwd);
		if (iUID > 0)
		{
			sEmail		= textBox1.Text.Trim();
			sFirstName	= textBox2.Text.Trim();
			sLastName	= textBox3.Text.Trim();
			// sPassword keeps the trimmed plain password, not the hash that was stored.
			sPassword	= textBox4.Text.Trim();
		}
		// DialogResult is OK whether or not CreateUser succeeded, so callers go by iUID > 0.
		this.DialogResult = DialogResult.OK;
		this.Close();
	}

	/// <summary>
	/// Because button2 is the form's CancelButton, pressing Esc also clicks this button.
	/// </summary>
	private void button2_Click(object sender, System.EventArgs e)
	{
		this.DialogResult = DialogResult.Cancel;
		this.Close();
	}
}
