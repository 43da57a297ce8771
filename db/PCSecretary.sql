-- PCSecretary: the accounts database. UserTable holds one row per RALVAVAN account; each account's
-- own data lives in the database pcsec<UserID> that PSUmgr creates. Password is the uppercase MD5
-- hex of the password; Status, TOKEN and SecretToken are set when PSUmgr creates the account.
CREATE TABLE [dbo].[UserTable] (
	[UserID] [bigint] IDENTITY (1, 1) NOT NULL PRIMARY KEY CLUSTERED,
	[Email] [nvarchar] (255) NOT NULL,
	[FirstName] [nvarchar] (100) NULL,
	[LastName] [nvarchar] (100) NULL,
	[Password] [nvarchar] (50) NULL,
	[Status] [int] NULL,
	[TOKEN] [nvarchar] (50) NULL,
	[SecretToken] [nvarchar] (50) NULL
) ON [PRIMARY]
GO
