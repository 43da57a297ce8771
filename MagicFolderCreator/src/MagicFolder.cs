/*
 * Keeps a magic folder in a SQL Server database. A folder is identified by the set of topics it is
 * linked to, and it links to file, folder and web-page entries through the Network table. Save
 * must run first: it finds the folder row whose topic links match the topics added with addTopic,
 * or creates one, and stores its GlobalID in id_. The URI methods then read id_ and the URIs
 * queued with AddUri to link, unlink or rename entries, each URI in its own transaction. The three
 * search methods only read the tables, matching every space-separated word with LIKE.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.IO;
using System.Threading;
using System.Text;

namespace MagicFolderCreator
{
	/// <summary>
	/// Holds one folder's topics, the URIs queued for the next database call, and the folder's
	/// GlobalID once Save has set it; every database method opens and closes its own connection.
	/// </summary>
	public class MagicFolder
	{
		/// <summary>
		/// Type codes. The three URI codes are compared with MagicFolderUri.Type strings to choose
		/// a table, and each code is converted to an integer before it is written to GlobalID.Type
		/// ("6" becomes 6). DBType is the type given to the GlobalID row that Save creates for a
		/// new folder.
		/// </summary>
		public const string DBType = "4";
		public const string FileType = "6";
		public const string WebType = "7";
		public const string FolderType = "20";
		/// <summary>
		/// Created on the first addTopic and keyed by each Topic's Value. Save walks it three times
		/// and puts its Count into the matching query, so at least one topic must be added before
		/// Save.
		/// </summary>
		private TopicDictionary topics_;
		/// <summary>
		/// The folder's GlobalID as text. It is null until Save finds or creates the row, and Save
		/// sets it back to null on failure. SaveUriToDatabase converts it to the FromGlobalID of
		/// each new link.
		/// </summary>
		private string id_;
		/// <summary>
		/// Created by the first AddUri call. The URI methods return false while it is still null,
		/// and they process its entries in the order they were added.
		/// </summary>
		private ArrayList uris_;

		public string ID
		{
			get
			{
				return id_;
			}
		}

		public MagicFolder()
		{
		}

		/// <summary>
		/// Creates the dictionary on first use, then stores a new Topic under the Value that Topic
		/// reports for the given text.
		/// </summary>
		public void addTopic(string strTopic)
		{
			if (topics_ == null)
			{
				topics_ = new TopicDictionary();
			}

			Topic newTopic = new Topic(strTopic);
			topics_.Add(newTopic.Value, newTopic);
		}

		/// <summary>
		/// Resolves id_ in one transaction. It saves the topics, looks for an existing folder
		/// linked to exactly these topics, and creates and links a new folder row when there is
		/// none. The method returns nothing: callers read ID, which is null after a failure.
		/// </summary>
		public void Save()
		{
			// Without a database name nothing is attempted, and id_ keeps whatever value it
			// already had.
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return;
			}

			string query = "SELECT 1";
			object magicFolderReturned = null;
			using (SqlConnection connection = new SqlConnection(DBConnection.GetConnectionString()))
			{
				if (connection == null) return;
				try
				{
					// Open is synchronous. On the first pass it opens the connection and the
					// thread sleeps 200 ms; on the second pass the state is Open, so the loop
					// breaks. An exception from Open goes to the outer catch.
					for (int i=0; i<10; i++)
					{
						if(connection.State == ConnectionState.Closed) connection.Open();
						else if (connection.State == ConnectionState.Open || connection.State == ConnectionState.Connecting) break;
						System.Threading.Thread.Sleep(200);
					}

					// One command and one transaction carry the topic saves and every statement
					// below, so they commit or roll back together. The "SELECT 1" text is replaced
					// before any query runs.
					SqlCommand command = new SqlCommand(query, connection);
					SqlTransaction transaction = connection.BeginTransaction();
					command.Transaction = transaction;

					// Each topic is saved through the shared command before the next loop reads
					// topics_[key].ID for the match parameters. With no topics added, topics_ is
					// null, this loop throws, and the outer catch clears id_.
					foreach (string key in topics_.Keys)
					{
						Topic currentTopic = topics_[key];
						currentTopic.Save(command);
					}

					// Builds the IN list from numbered parameters. With three topics it becomes
					// "(@pTopicID0, @pTopicID1, @pTopicID2)". Each name comes from the list's
					// current Count, so every name is unique.
					StringBuilder topicIDList = new StringBuilder("(");
					ArrayList topicParamNames = new ArrayList();
					foreach (string key in topics_.Keys)
					{
						string topicParamName = "@pTopicID" + topicParamNames.Count;
						if (topicParamNames.Count > 0)
						{
							topicIDList.Append(", ");
						}
						topicIDList.Append(topicParamName);
						command.Parameters.Add(topicParamName, System.Data.SqlDbType.BigInt).Value = Convert.ToInt32(topics_[key].ID);
						topicParamNames.Add(topicParamName);
					}
					topicIDList.Append(")");

					// The inner query keeps sources linked to all N given topics whose targets
					// have GlobalID.Type 3. The outer query keeps those whose links to Type 3
					// targets number exactly N. Example with topics A and B: a source linked to A
					// and B matches, but a source linked to A, B and a third Type 3 item has count
					// 3, fails the outer check, and the folder is created anew.
					StringBuilder query1 = new StringBuilder();
					query1.Append("	SELECT	FromGlobalID");
					query1.Append("	FROM	dbo.Network INNER JOIN dbo.GlobalID ON Network.ToGlobalID=GlobalID.GlobalID");
					query1.Append("	WHERE FromGlobalID IN");
					query1.Append("	(");
					query1.Append("		SELECT	FromGlobalID");
					query1.Append("		FROM	dbo.Network INNER JOIN dbo.GlobalID ON Network.ToGlobalID=GlobalID.GlobalID");
					query1.AppendFormat("		WHERE	ToGlobalID IN {0} AND GlobalID.Type={1}",topicIDList.ToString(), "3");
					query1.AppendFormat("		GROUP BY FromGlobalID having count(FromGlobalID)={0}",topics_.Count);
					query1.Append("	)");
					query1.AppendFormat("	AND GlobalID.TYPE={0}", "3");
					query1.AppendFormat("	GROUP BY FromGlobalID having count(FromGlobalID) ={0}",topics_.Count);

					// ExecuteScalar returns the first column of the first row, or null when no row
					// matches, and that null selects the create branch below.
					command.CommandText = query1.ToString();
					magicFolderReturned = command.ExecuteScalar();
					// The topic parameters are removed by name so the statements that follow on
					// the same command do not carry them.
					foreach (string topicParamName in topicParamNames)
					{
						command.Parameters.RemoveAt(topicParamName);
					}
					// If more than one source matched, ExecuteScalar gives only the first row's
					// value.
					if (magicFolderReturned != null)
					{
						id_ = magicFolderReturned.ToString();
					}
					else
					{
						//Magic folder does not exist. Create it
						command.CommandText = "INSERT INTO GlobalID(Type, LastAccess) VALUES(@pType, GETDATE()) SELECT SCOPE_IDENTITY()";

						SqlParameter param;
						// @pType carries DBType. The batch inserts a GlobalID row, and
						// SCOPE_IDENTITY returns the identity just created in this scope, which
						// becomes id_.
						param = command.Parameters.Add("@pType", System.Data.SqlDbType.TinyInt);
						param.Direction = ParameterDirection.Input;
						param.Value = MagicFolderCreator.MagicFolder.DBType;

						id_ = command.ExecuteScalar().ToString();

						// IF NOT EXISTS keeps the same link pair from being inserted twice.
						command.CommandText ="	IF NOT EXISTS(SELECT 1 FROM Network WHERE FromGlobalID=@pFromglobalID AND ToGlobalID=@pToGlobalID)"
						+"	BEGIN"
						+"		INSERT INTO Network(FromGlobalID, ToGlobalID) VALUES (@pFromGlobalID, @pToglobalID)"
						+"	END";

						// Both link parameters are declared once here; each ExecuteNonQuery below
						// sets their values again.
						param = command.Parameters.Add("@pFromGlobalID", System.Data.SqlDbType.BigInt);
						param.Direction = ParameterDirection.Input;

						param = command.Parameters.Add("@pToGlobalID", System.Data.SqlDbType.BigInt);
						param.Direction = ParameterDirection.Input;

						//Associate the magic folder with the topics
						foreach (string key in topics_.Keys)
						{
							// Each pass writes one link from the new folder to a topic. For a
							// folder 50 with topics 10 and 11 this inserts 50→10 and 50→11, then
							// the self-link 50→50 below.
							command.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(id_);
							command.Parameters["@pToGlobalID"].Value = Convert.ToInt32(topics_[key].ID);

							command.ExecuteNonQuery();
						}

						//Finaly Associate the magic folder with itself
						command.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(id_);
						// The self-link is part of the rows this branch writes for every new
						// folder.
						command.Parameters["@pToGlobalID"].Value = Convert.ToInt32(id_);
						command.ExecuteNonQuery();

						// Clears @pType and the link parameters so the command is left with no
						// parameters.
						command.Parameters.Clear();
					}

					//Finaly, Commit the transaction
					try
					{
						// If Commit throws, a rollback is tried here. The commit failure is
						// handled in this block and is not passed to the outer catch.
						transaction.Commit();
					}
					catch 
					{
						try
						{
							transaction.Rollback();
						}
						catch (SqlException exRollback)
						{
							// A failed rollback is only written to the log, when a log is
							// configured.
							if (DBConnection.dbLog != null)
							{
								DBConnection.dbLog.Write("MagicFolder.Save()\t: RollBack operation failed");
								DBConnection.dbLog.Write("MagicFolder.Save()\t:" + exRollback.Message);
							}
						}
						finally
						{
							// After a commit failure the connection is closed and the command
							// disposed here; the outer finally checks the state again, so closing
							// twice is avoided.
							if (connection != null && connection.State != ConnectionState.Closed)
							{
								connection.Close();
							}
							if (command != null)
							{
								command.Dispose();
							}
						}
					}
				}
				catch(Exception ex)
				{
					// Any failure before the commit, including a missing topic dictionary or a
					// failed Open, leaves id_ null and writes the message to the log when one is
					// configured.
					id_ = null;
					if (DBConnection.dbLog != null)
					{
						DBConnection.dbLog.Write("MagicFolder.Save()\t:" + ex.Message);
					}
				}
				finally
				{
					// The connection is closed here on every path, and the using block then
					// disposes it.
					if (connection != null && connection.State != ConnectionState.Closed)
					{
						connection.Close();
					}
					// Failure is judged only by id_ being null, so the log line is written after
					// any exception that reached the outer catch.
					if (id_ == null && DBConnection.dbLog != null)
					{
						DBConnection.dbLog.Write("Magic Folder " + id_ + "failed to create.");
					}
				}
			}
		}

		private void CreateMagicFolderInDatabase(SqlCommand command)
		{
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return;
			}
			try
			{
				command.CommandText = "INSERT INTO GlobalID(Type, LastAccess) VALUES(@pType, GETDATE()) SELECT SCOPE_IDENTITY()";

				SqlParameter param;
				param = command.Parameters.Add("@pType", System.Data.SqlDbType.TinyInt);
				param.Direction = ParameterDirection.Input;
				param.Value = MagicFolderCreator.MagicFolder.DBType;

				id_ = command.ExecuteScalar().ToString();

				command.CommandText ="	IF NOT EXISTS(SELECT 1 FROM Network WHERE FromGlobalID=@pFromglobalID AND ToGlobalID=@pToGlobalID)"
					+"	BEGIN"
					+"		INSERT INTO Network(FromGlobalID, ToGlobalID) VALUES (@pFromGlobalID, @pToglobalID)"
					+"	END";

				param = command.Parameters.Add("@pFromGlobalID", System.Data.SqlDbType.BigInt);
				param.Direction = ParameterDirection.Input;

				param = command.Parameters.Add("@pToGlobalID", System.Data.SqlDbType.BigInt);
				param.Direction = ParameterDirection.Input;

				//Associate the magic folder with the topics
				foreach (string key in topics_.Keys)
				{
					command.Parameters["@pFromGlobalID"].Value = id_;
					command.Parameters["@pToGlobalID"].Value = topics_[key].ID;
					command.ExecuteNonQuery();
				}

				//Finaly Associate the magic folder with itself
				command.Parameters["@pFromGlobalID"].Value = id_;
				command.Parameters["@pToGlobalID"].Value = id_;
				command.ExecuteNonQuery();
			}
			catch(Exception ex)
			{
				if (DBConnection.dbLog != null)
				{
					DBConnection.dbLog.Write("MagicFolder.CreateMagicFolderInDatabase():\t" + ex.Message);
				}
			}
			finally
			{
				command.Parameters.Clear();
			}
		}


		/// <summary>
		/// Links every queued URI to this folder. For each URI it finds or creates the URI's row in
		/// its table, finds or creates the matching GlobalID row, and then adds the link from id_
		/// to that GlobalID. Save must have set id_ first. The result is false with no database
		/// name, no queued URIs, or an error outside the per-URI handling.
		/// </summary>
		public bool SaveUriToDatabase()
		{
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return false;
			}

			bool bIsSaveCommitted = false;
			if (uris_ == null)
			{
				return false;
			}

			// Find-or-insert batch: returns the LocalID of the first row with this path, or
			// inserts a row and returns its new identity. Either way ExecuteScalar yields one
			// number.
			StringBuilder queryFile = new StringBuilder();
			queryFile.Append("	IF EXISTS(SELECT 1 FROM FileTable WHERE Path=@pPath)");
			queryFile.Append("	BEGIN	");
			queryFile.Append("		Select Top 1 LocalID FROM FileTable	WHERE Path=@pPath");
			queryFile.Append("	END");
			queryFile.Append("	ELSE");
			queryFile.Append("	BEGIN");
			queryFile.Append("		INSERT INTO FileTable(Path, Description, LastAccess) VALUES (@pPath, @pdescription, GETDATE()) select SCOPE_IDENTITY()");
			queryFile.Append("	END");

			// Same pattern as the file batch, against FolderTable.
			StringBuilder queryFolder = new StringBuilder();
			queryFolder.Append("	IF EXISTS(SELECT 1 FROM FolderTable WHERE Path=@pPath)");
			queryFolder.Append("	BEGIN	");
			queryFolder.Append("		Select Top 1 LocalID FROM FolderTable WHERE Path=@pPath");
			queryFolder.Append("	END");
			queryFolder.Append("	ELSE");
			queryFolder.Append("	BEGIN");
			queryFolder.Append("		INSERT INTO FolderTable(Path, Description, LastAccess) VALUES (@pPath, @pdescription, GETDATE()) select SCOPE_IDENTITY()");
			queryFolder.Append("	END");

			// Web pages keep the path in URL and the title in TITLE; the batch is otherwise the
			// same as the file one.
			StringBuilder queryWeb = new StringBuilder();
			queryWeb.Append("	IF EXISTS(SELECT 1 FROM WebPage WHERE URL=@pPath)");
			queryWeb.Append("	BEGIN	");
			queryWeb.Append("		Select Top 1 LocalID FROM WebPage	WHERE URL=@pPath");
			queryWeb.Append("	END");
			queryWeb.Append("	ELSE");
			queryWeb.Append("	BEGIN");
			queryWeb.Append("		INSERT INTO WebPage(URL, TITLE, LastAccess) VALUES (@pPath, @pdescription, GETDATE()) select SCOPE_IDENTITY()");
			queryWeb.Append("	END");

			// The lookup uses LocalID together with Type, because the same LocalID number can
			// appear in more than one of the three tables. The batch returns the GlobalID, or the
			// identity of a newly inserted row.
			StringBuilder queryGlobal = new StringBuilder();
			queryGlobal.Append("	IF EXISTS(SELECT 1 FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType)");
			queryGlobal.Append("	BEGIN	");
			queryGlobal.Append("		Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
			queryGlobal.Append("	END");
			queryGlobal.Append("	ELSE");
			queryGlobal.Append("	BEGIN");
			queryGlobal.Append("		INSERT INTO GlobalID(LocalID, Type, LastAccess) VALUES (@pLocalID, @pType, GETDATE()) select SCOPE_IDENTITY()");
			queryGlobal.Append("	END");

			// Adds the folder→URI link only when that pair is not already in Network, so saving
			// the same URI twice leaves one row.
			StringBuilder queryAssociation = new StringBuilder();
			queryAssociation.Append("	IF NOT EXISTS(SELECT 1 FROM Network WHERE FromGlobalID=@pFromGlobalID AND  ToGlobalID=@pToglobalID)");
			queryAssociation.Append("	BEGIN");
			queryAssociation.Append("		INSERT INTO Network(FromGlobalID, ToGlobalID) VALUES (@pFromGlobalID, @pToglobalID)");
			queryAssociation.Append("	END");


			int iUriLocalID=0;
			int iGlobalID=0;
			

			using (SqlConnection connection = new SqlConnection(DBConnection.GetConnectionString()))
			{
				if (connection == null) return false;
				try
				{
					// Same open loop as in Save, except that it sleeps 1000 ms before the second
					// pass breaks.
					for (int i=0; i<10; i++)
					{
						if(connection.State == ConnectionState.Closed) connection.Open();
						else if (connection.State == ConnectionState.Open || connection.State == ConnectionState.Connecting) break;
						Thread.Sleep(1000);
					}

					SqlCommand command = connection.CreateCommand();
					command.Connection = connection;

					SqlParameter param;
					// The six parameters are declared once and shared by the three statements.
					// Each statement sets all six, because the whole collection is sent every
					// time, whether or not the SQL names a parameter.
					param = command.Parameters.Add("@pPath", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pDescription", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pType", System.Data.SqlDbType.TinyInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pLocalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pFromGlobalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pToGlobalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.InputOutput;

					foreach (MagicFolderUri uri in uris_)
					{
						// Each URI gets its own transaction, so a failure rolls back only that
						// URI's rows and the loop goes on to the next one.
						SqlTransaction transaction = connection.BeginTransaction();
						command.Transaction = transaction;
						try
						{
							
							// The type string selects which find-or-insert batch runs: "6" is a
							// file, "20" a folder, "7" a web page.
							switch(uri.Type)
							{
								case FileType:
									command.CommandText = queryFile.ToString();
									break;
								case FolderType:
									command.CommandText = queryFolder.ToString();
									break;
								case WebType:
									command.CommandText = queryWeb.ToString();
									break;
								default:
									break;
							}

							command.Parameters["@pPath"].Value = uri.Path;
							command.Parameters["@pDescription"].Value = uri.Title;
							// @pType is a TinyInt, so the type string is converted first; "20" is
							// sent as 20.
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pLocalID"].Value = 0;
							command.Parameters["@pFromGlobalID"].Value = 0;
							command.Parameters["@pToGlobalID"].Value = 0;

							// The LocalID from the table batch becomes the key for the GlobalID
							// lookup.
							iUriLocalID = Convert.ToInt32(command.ExecuteScalar().ToString());

							command.CommandText = queryGlobal.ToString();
							command.Parameters["@pLocalID"].Value = iUriLocalID;
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pPath"].Value = uri.Path;
							command.Parameters["@pDescription"].Value = uri.Title;
							command.Parameters["@pFromGlobalID"].Value = 0;
							command.Parameters["@pToGlobalID"].Value = 0;
							// The same Type value that chose the table is written with the
							// LocalID, so a folder path always gets a Type 20 GlobalID row.
							iGlobalID = Convert.ToInt32(command.ExecuteScalar().ToString());
							
							command.CommandText = queryAssociation.ToString();
							// The link goes from this folder's GlobalID (id_) to the URI's
							// GlobalID.
							command.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(id_);
							command.Parameters["@pToGlobalID"].Value = iGlobalID;
							command.Parameters["@pPath"].Value = "";
							command.Parameters["@pDescription"].Value = "";
							command.Parameters["@pType"].Value = 0;
							command.Parameters["@pLocalID"].Value = 0;
							command.ExecuteNonQuery();

							transaction.Commit();
							// This flag is overwritten for each URI, so the method's result
							// reflects only the last URI processed.
							bIsSaveCommitted = true;
						}	
						catch (Exception ex)
						{
							// The error and the URI path are logged, and then the transaction for
							// this URI is rolled back.
							bIsSaveCommitted = false;
							if (DBConnection.dbLog != null)
							{
								DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + ex.Message);
								DBConnection.dbLog.Write("Failed To Save " + uri.Path);
							}

							try
							{
								transaction.Rollback();
							} 
							catch (SqlException sqlRE)
							{
								bIsSaveCommitted = false;
								if (DBConnection.dbLog != null)
								{
									DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + sqlRE.Message);
									DBConnection.dbLog.Write("Failed To roll back database changes.");
								}
							}
						}
						finally
						{
							if (command != null)
							{
								command.Dispose();
							}
						}
					}
				} 
				catch (Exception ex)
				{
					// Errors outside the per-URI handling, such as a failed Open, are shown to the
					// user in a message box, and the method returns false.
					bIsSaveCommitted = false;
					System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed)
					{
						connection.Close();
					}
				} 
			} 
			

			// True only when the last URI in uris_ committed; earlier failures show up only in the
			// log.
			if (bIsSaveCommitted)
			{
				return true;
			}

			return false;
		}

		/// <summary>
		/// Removes every queued URI from the database. For each URI it looks up the LocalID and
		/// GlobalID, deletes every Network row that points at the URI, deletes its GlobalID row,
		/// and finally deletes its path row. The return value follows the same rules as
		/// SaveUriToDatabase.
		/// </summary>
		public bool WipeUriFromDatabase()
		{
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return false;
			}

			bool bIsSaveCommitted = false;
			if (uris_ == null)
			{
				return false;
			}

			// These lookups write nothing: each one returns the LocalID, or 0 when the path is not
			// stored.
			StringBuilder queryLocalIDFile = new StringBuilder();
			queryLocalIDFile.Append("	IF EXISTS(SELECT 1 FROM FileTable WHERE Path=@pPath)");
			queryLocalIDFile.Append("	BEGIN	");
			queryLocalIDFile.Append("		Select Top 1 LocalID FROM FileTable	WHERE Path=@pPath");
			queryLocalIDFile.Append("	END");
			queryLocalIDFile.Append("	ELSE");
			queryLocalIDFile.Append("	BEGIN");
			queryLocalIDFile.Append("		Select 0");
			queryLocalIDFile.Append("	END");

			StringBuilder queryLocalIDFolder = new StringBuilder();
			queryLocalIDFolder.Append("	IF EXISTS(SELECT 1 FROM FolderTable WHERE Path=@pPath)");
			queryLocalIDFolder.Append("	BEGIN	");
			queryLocalIDFolder.Append("		Select Top 1 LocalID FROM FolderTable	WHERE Path=@pPath");
			queryLocalIDFolder.Append("	END");
			queryLocalIDFolder.Append("	ELSE");
			queryLocalIDFolder.Append("	BEGIN");
			queryLocalIDFolder.Append("		Select 0");
			queryLocalIDFolder.Append("	END");

			StringBuilder queryLocalIDWeb = new StringBuilder();
			queryLocalIDWeb.Append("	IF EXISTS(Select Top 1 LocalID FROM WebPage	WHERE URL=@pPath)");
			queryLocalIDWeb.Append("	BEGIN	");
			queryLocalIDWeb.Append("		Select Top 1 LocalID FROM WebPage	WHERE URL=@pPath");
			queryLocalIDWeb.Append("	END");
			queryLocalIDWeb.Append("	ELSE");
			queryLocalIDWeb.Append("	BEGIN");
			queryLocalIDWeb.Append("		Select 0");
			queryLocalIDWeb.Append("	END");

			// Returns the GlobalID of the (LocalID, Type) pair, or 0 when there is none.
			StringBuilder queryGlobalID = new StringBuilder();
			queryGlobalID.Append("	IF EXISTS(Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType)");
			queryGlobalID.Append("	BEGIN	");
			queryGlobalID.Append("		Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
			queryGlobalID.Append("	END");
			queryGlobalID.Append("	ELSE");
			queryGlobalID.Append("	BEGIN");
			queryGlobalID.Append("		Select 0");
			queryGlobalID.Append("	END");
			
			StringBuilder queryWipeUriInNetwork = new StringBuilder();
			// Matches only on ToGlobalID, so the URI's links are removed from every folder, not
			// just this one.
			queryWipeUriInNetwork.Append("	DELETE FROM Network WHERE ToGlobalID=@pToGlobalID");

			StringBuilder queryWipeUriInGlobalID = new StringBuilder();
			// The GlobalID row is found by LocalID and Type, so only the row for this table's
			// entry is removed.
			queryWipeUriInGlobalID.Append("	DELETE FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
			
			// The path rows are deleted by path, so every row with that exact path is removed.
			StringBuilder queryWipeUriInFile = new StringBuilder();
			queryWipeUriInFile.Append("	DELETE FROM FileTable	WHERE Path=@pPath");

			StringBuilder queryWipeUriInFolder = new StringBuilder();
			queryWipeUriInFolder.Append("	DELETE FROM FolderTable	WHERE Path=@pPath");

			StringBuilder queryWipeUriInWeb = new StringBuilder();
			queryWipeUriInWeb.Append("	DELETE FROM WebPage	WHERE URL=@pPath");

			int iUriLocalID=0;
			int iGlobalID=0;

			using (SqlConnection connection = new SqlConnection(DBConnection.GetConnectionString()))
			{
				if (connection == null) return false;
				try
				{
					for (int i=0; i<10; i++)
					{
						if(connection.State == ConnectionState.Closed) connection.Open();
						else if (connection.State == ConnectionState.Open || connection.State == ConnectionState.Connecting) break;
						Thread.Sleep(200);
					}

					SqlCommand command = connection.CreateCommand();
					command.Connection = connection;

					SqlParameter param;
					param = command.Parameters.Add("@pPath", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pDescription", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pType", System.Data.SqlDbType.TinyInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pLocalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pFromGlobalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pToGlobalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.InputOutput;

					foreach (MagicFolderUri uri in uris_)
					{
						// One transaction per URI, so its three deletes happen together or not at
						// all.
						SqlTransaction transaction = connection.BeginTransaction();
						command.Transaction = transaction;
						try
						{

							// Chooses the LocalID lookup that matches the URI's table.
							switch(uri.Type)
							{
								case FileType:
									command.CommandText = queryLocalIDFile.ToString();
									break;
								case FolderType:
									command.CommandText = queryLocalIDFolder.ToString();
									break;
								case WebType:
									command.CommandText = queryLocalIDWeb.ToString();
									break;
								default:
									break;
							}

							command.Parameters["@pPath"].Value = uri.Path;
							command.Parameters["@pDescription"].Value = uri.Title;
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pLocalID"].Value = 0;
							command.Parameters["@pFromGlobalID"].Value = 0;
							command.Parameters["@pToGlobalID"].Value = 0;

							// The lookup batch always returns one value, which is 0 when the path
							// is not stored.
							string result = command.ExecuteScalar().ToString();
							if (result == null)
							{
								//No uri was found. Simply skip this iteration
								continue;
							}
							else
							{
								iUriLocalID = Convert.ToInt32(result);
							}

							//Find the global ID associated to the uri
							command.CommandText = queryGlobalID.ToString();
							command.Parameters["@pLocalID"].Value = iUriLocalID;
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pPath"].Value = uri.Path;
							command.Parameters["@pDescription"].Value = uri.Title;
							command.Parameters["@pFromGlobalID"].Value = 0;
							command.Parameters["@pToGlobalID"].Value = 0;
							result = command.ExecuteScalar().ToString();
							if (result == null)
							{
								continue;
							}
							else
							{
								iGlobalID = Convert.ToInt32(result);
							}

							//Wipe the association to the magic folder.
							command.CommandText = queryWipeUriInNetwork.ToString();
							// @pToGlobalID selects the rows; the other parameters get placeholder
							// values because the whole collection is sent with the command.
							command.Parameters["@pFromGlobalID"].Value = 0;
							command.Parameters["@pToGlobalID"].Value = iGlobalID;
							command.Parameters["@pPath"].Value = "";
							command.Parameters["@pDescription"].Value = "";
							command.Parameters["@pType"].Value = 0;
							command.Parameters["@pLocalID"].Value = 0;
							command.ExecuteNonQuery();

							//Wipe the GlobalID
							command.CommandText = queryWipeUriInGlobalID.ToString();
							// @pType and @pLocalID are set again here because the statement before
							// this one reset them to 0.
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pLocalID"].Value = iUriLocalID;
							command.ExecuteNonQuery();

							//Finaly wipe the uri id
							switch(uri.Type)
							{
								case FileType:
									command.CommandText = queryWipeUriInFile.ToString();
									break;
								case FolderType:
									command.CommandText = queryWipeUriInFolder.ToString();
									break;
								case WebType:
									command.CommandText = queryWipeUriInWeb.ToString();
									break;
								default:
									break;
							}
							// The switch above chose the delete statement for the URI's table;
							// @pPath is set back to the URI path because the Network step cleared
							// it.
							command.Parameters["@pPath"].Value = uri.Path;
							command.ExecuteNonQuery();

							transaction.Commit();
							// As in SaveUriToDatabase, the flag records only whether the last URI
							// committed.
							bIsSaveCommitted = true;
						}	
						catch (Exception ex)
						{
							bIsSaveCommitted = false;
							if (DBConnection.dbLog != null)
							{
								DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + ex.Message);
								DBConnection.dbLog.Write("Failed To Save " + uri.Path);
							}

							try
							{
								transaction.Rollback();
							} 
							catch (SqlException sqlRE)
							{
								bIsSaveCommitted = false;
								if (DBConnection.dbLog != null)
								{
									DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + sqlRE.Message);
									DBConnection.dbLog.Write("Failed To roll back database changes.");
								}
							}
						}
						finally
						{
							if (command != null)
							{
								command.Dispose();
							}
						}
					}
				} 
				catch (Exception ex)
				{
					bIsSaveCommitted = false;
					System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed)
					{
						connection.Close();
					}
				} 
			} 
			

			// True only when the last URI was wiped and committed.
			if (bIsSaveCommitted)
			{
				return true;
			}

			return false;
		}

		public bool DeleteUriFromDatabase_NOTWORKING_YET()
		{
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return false;
			}

			bool bIsSaveCommitted = false;
			if (uris_ == null)
			{
				return false;
			}

			StringBuilder queryLocalIDFile = new StringBuilder();
			queryLocalIDFile.Append("		Select Top 1 LocalID FROM FileTable	WHERE Path=@pPath");

			StringBuilder queryLocalIDFolder = new StringBuilder();
			queryLocalIDFolder.Append("		Select Top 1 LocalID FROM FolderTable WHERE Path=@pPath");

			StringBuilder queryLocalIDWeb = new StringBuilder();
			queryLocalIDWeb.Append("		Select Top 1 LocalID FROM WebPage	WHERE URL=@pPath");

			StringBuilder queryGlobalID = new StringBuilder();
			queryGlobalID.Append("		Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
			
			StringBuilder queryWipeUriInNetwork = new StringBuilder();
			queryWipeUriInNetwork.Append("	DELETE FROM Network WHERE FromGlobalID=@pFromGlobalID AND ToGlobalID=@pToGlobalID");

			StringBuilder queryWipeUriInGlobalID = new StringBuilder();
			queryWipeUriInGlobalID.Append(" IF NOT EXISTS(SELECT 1 FROM Network WHERE ToGlobalID=@pToglobalID)");
			queryWipeUriInGlobalID.Append(" BEGIN");
			queryWipeUriInGlobalID.Append("	DELETE FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
			queryWipeUriInGlobalID.Append(" END");
			
			StringBuilder queryWipeUriInFile = new StringBuilder();
			queryWipeUriInFile.Append(" IF NOT EXISTS(SELECT 1 FROM Network WHERE ToGlobalID=@pToglobalID)");
			queryWipeUriInFile.Append(" BEGIN");
			queryWipeUriInFile.Append("	DELETE FROM FileTable	WHERE Path=@pPath");
			queryWipeUriInFile.Append(" END");

			StringBuilder queryWipeUriInFolder = new StringBuilder();
			queryWipeUriInFolder.Append(" IF NOT EXISTS(SELECT 1 FROM Network WHERE ToGlobalID=@pToglobalID)");
			queryWipeUriInFolder.Append(" BEGIN");
			queryWipeUriInFolder.Append("	DELETE FROM FolderTable	WHERE Path=@pPath");
			queryWipeUriInFolder.Append(" END");

			StringBuilder queryWipeUriInWeb = new StringBuilder();
			queryWipeUriInWeb.Append(" IF NOT EXISTS(SELECT 1 FROM Network WHERE ToGlobalID=@pToglobalID)");
			queryWipeUriInWeb.Append(" BEGIN");
			queryWipeUriInWeb.Append("	DELETE FROM WebPage	WHERE URL=@pPath");
			queryWipeUriInWeb.Append(" END");

			int iUriLocalID=0;
			int iGlobalID=0;

			using (SqlConnection connection = new SqlConnection(DBConnection.GetConnectionString()))
			{
				if (connection == null) return false;
				try
				{
					for (int i=0; i<10; i++)
					{
						if(connection.State == ConnectionState.Closed) connection.Open();
						else if (connection.State == ConnectionState.Open || connection.State == ConnectionState.Connecting) break;
						Thread.Sleep(200);
					}

					SqlCommand command = connection.CreateCommand();
					command.Connection = connection;

					SqlParameter param;
					param = command.Parameters.Add("@pPath", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pDescription", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pType", System.Data.SqlDbType.TinyInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pLocalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pFromGlobalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pToGlobalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.InputOutput;

					foreach (MagicFolderUri uri in uris_)
					{
						SqlTransaction transaction = connection.BeginTransaction();
						command.Transaction = transaction;
						try
						{

							switch(uri.Type)
							{
								case FileType:
									command.CommandText = queryLocalIDFile.ToString();
									break;
								case FolderType:
									command.CommandText = queryLocalIDFolder.ToString();
									break;
								case WebType:
									command.CommandText = queryLocalIDWeb.ToString();
									break;
								default:
									break;
							}

							command.Parameters["@pPath"].Value = uri.Path;
							command.Parameters["@pDescription"].Value = uri.Title;
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pLocalID"].Value = 0;
							command.Parameters["@pFromGlobalID"].Value = 0;
							command.Parameters["@pToGlobalID"].Value = 0;

							string result = command.ExecuteScalar().ToString();
							if (result == null)
							{
								//No uri was found. Simply skip this iteration
								continue;
							}
							else
							{
								iUriLocalID = Convert.ToInt32(result);
							}

							//Find the global ID associated to the uri
							command.CommandText = queryGlobalID.ToString();
							command.Parameters["@pLocalID"].Value = iUriLocalID;
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pPath"].Value = uri.Path;
							command.Parameters["@pDescription"].Value = uri.Title;
							command.Parameters["@pFromGlobalID"].Value = 0;
							command.Parameters["@pToGlobalID"].Value = 0;
							result = command.ExecuteScalar().ToString();
							if (result == null)
							{
								continue;
							}
							else
							{
								iGlobalID = Convert.ToInt32(result);
							}

							//Wipe the association to the magic folder.
							command.CommandText = queryWipeUriInNetwork.ToString();
							command.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(ID);
							command.Parameters["@pToGlobalID"].Value = iGlobalID;
							command.Parameters["@pPath"].Value = "";
							command.Parameters["@pDescription"].Value = "";
							command.Parameters["@pType"].Value = 0;
							command.Parameters["@pLocalID"].Value = 0;
							command.ExecuteNonQuery();

							//Wipe the GlobalID
							command.CommandText = queryWipeUriInGlobalID.ToString();
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pLocalID"].Value = iUriLocalID;
							command.ExecuteNonQuery();

							//Finaly wipe the uri id
							switch(uri.Type)
							{
								case FileType:
									command.CommandText = queryWipeUriInFile.ToString();
									break;
								case FolderType:
									command.CommandText = queryWipeUriInFolder.ToString();
									break;
								case WebType:
									command.CommandText = queryWipeUriInWeb.ToString();
									break;
								default:
									break;
							}
							command.Parameters["@pPath"].Value = uri.Path;
							command.ExecuteNonQuery();

							transaction.Commit();
							bIsSaveCommitted = true;
						}	
						catch (Exception ex)
						{
							bIsSaveCommitted = false;
							if (DBConnection.dbLog != null)
							{
								DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + ex.Message);
								DBConnection.dbLog.Write("Failed To Save " + uri.Path);
							}

							try
							{
								transaction.Rollback();
							} 
							catch (SqlException sqlRE)
							{
								bIsSaveCommitted = false;
								if (DBConnection.dbLog != null)
								{
									DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + sqlRE.Message);
									DBConnection.dbLog.Write("Failed To roll back database changes.");
								}
							}
						}
						finally
						{
							if (command != null)
							{
								command.Dispose();
							}
						}
					}
				} 
				catch (Exception ex)
				{
					bIsSaveCommitted = false;
					System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed)
					{
						connection.Close();
					}
				} 
			} 
			

			if (bIsSaveCommitted)
			{
				return true;
			}

			return false;
		}

		/// <summary>
		/// Moves each queued URI from its OldPath to its Path. If the new path is not stored yet,
		/// the old row is renamed in place. If it is stored, the old entry's links are moved onto
		/// the new entry and the old rows are deleted. After a folder rename, the stored file paths
		/// under the old folder are rewritten too. Web URIs get no rename statement.
		/// </summary>
		public bool RenameUriToDatabase()
		{
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return false;
			}

			bool bIsSaveCommitted = false;
			if (uris_ == null)
			{
				return false;
			}


			// These lookups use @pPath, the new path, to find whether a row already exists at the
			// rename target; each returns 0 when none does.
			StringBuilder queryLocalIDFile = new StringBuilder();
			queryLocalIDFile.Append("	IF EXISTS(SELECT 1 FROM FileTable WHERE Path=@pPath)");
			queryLocalIDFile.Append("	BEGIN	");
			queryLocalIDFile.Append("		Select Top 1 LocalID FROM FileTable	WHERE Path=@pPath");
			queryLocalIDFile.Append("	END");
			queryLocalIDFile.Append("	ELSE");
			queryLocalIDFile.Append("	BEGIN");
			queryLocalIDFile.Append("		Select 0");
			queryLocalIDFile.Append("	END");

			StringBuilder queryLocalIDFolder = new StringBuilder();
			queryLocalIDFolder.Append("	IF EXISTS(SELECT 1 FROM FolderTable WHERE Path=@pPath)");
			queryLocalIDFolder.Append("	BEGIN	");
			queryLocalIDFolder.Append("		Select Top 1 LocalID FROM FolderTable WHERE Path=@pPath");
			queryLocalIDFolder.Append("	END");
			queryLocalIDFolder.Append("	ELSE");
			queryLocalIDFolder.Append("	BEGIN");
			queryLocalIDFolder.Append("		Select 0");
			queryLocalIDFolder.Append("	END");

			StringBuilder queryLocalIDWeb = new StringBuilder();
			queryLocalIDWeb.Append("	IF EXISTS(SELECT 1 FROM WebPage WHERE URL=@pPath)");
			queryLocalIDWeb.Append("	BEGIN	");
			queryLocalIDWeb.Append("		Select Top 1 LocalID FROM WebPage WHERE URL=@pPath");
			queryLocalIDWeb.Append("	END");
			queryLocalIDWeb.Append("	ELSE");
			queryLocalIDWeb.Append("	BEGIN");
			queryLocalIDWeb.Append("		Select 0");
			queryLocalIDWeb.Append("	END");

			StringBuilder queryGlobalID = new StringBuilder();
			queryGlobalID.Append("	IF EXISTS(Select 1 FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType)");
			queryGlobalID.Append(" BEGIN");
			queryGlobalID.Append("		Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
			queryGlobalID.Append(" END");
			queryGlobalID.Append(" ELSE");
			queryGlobalID.Append(" BEGIN");
			queryGlobalID.Append("		Select 0");
			queryGlobalID.Append(" END");

			// If OldPath is stored and Path is not, the row is updated in place, which keeps its
			// LocalID, GlobalID and links. If both are stored, links are merged. Example: old
			// GlobalID 10, new GlobalID 20. Folder F1 links only to 10 and F2 links to both. F1's
			// link is changed to F1→20. F2's link to 10 is deleted, so F2 keeps a single link to
			// 20. Then the old GlobalID and FileTable rows are deleted.
			StringBuilder queryRenameFile = new StringBuilder();
			queryRenameFile.Append("	IF EXISTS(SELECT Top 1 LocalID FROM FileTable WHERE Path=@pOldPath)");
			queryRenameFile.Append("		BEGIN");
			queryRenameFile.Append("			IF NOT EXISTS(SELECT Top 1 LocalID FROM FileTable WHERE Path=@pPath)");
			queryRenameFile.Append("				BEGIN");
			queryRenameFile.Append("					UPDATE FileTable");
			queryRenameFile.Append("					SET Path = @pPath, Description = @pDescription");
			queryRenameFile.Append("					WHERE Path=@pOldPath");
			queryRenameFile.Append("				END");
			queryRenameFile.Append("				ELSE");
			queryRenameFile.Append("				BEGIN");
			queryRenameFile.Append("					UPDATE Network");
			queryRenameFile.Append("					SET ToGlobalID=@pToGlobalID");
			queryRenameFile.Append("					WHERE ToGlobalID IN ");
			queryRenameFile.Append("					(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN");
			queryRenameFile.Append("					(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath))");
			queryRenameFile.Append("					AND FromGlobalID NOT IN");
			queryRenameFile.Append("					(SELECT ALL FromGlobalID FROM Network WHERE");
			queryRenameFile.Append("					ToGlobalID=@pToGlobalID AND FromGlobalID IN");
			queryRenameFile.Append("					(SELECT ALL FromGlobalID FROM Network WHERE ToGlobalID=@pToGlobalID))");
			queryRenameFile.Append("					DELETE FROM Network WHERE ToGlobalID IN");
			queryRenameFile.Append("					(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN");
			queryRenameFile.Append("					(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath))");
			queryRenameFile.Append("					DELETE FROM GlobalID WHERE Type=@pType AND LocalID IN");
			queryRenameFile.Append("					(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath)");
			queryRenameFile.Append("					DELETE FROM FileTable WHERE Path=@pOldPath");
			queryRenameFile.Append("				END");
			queryRenameFile.Append("		END");

			// Same rename-or-merge logic as the file batch, applied to FolderTable.
			StringBuilder queryRenameFolder = new StringBuilder();
			queryRenameFolder.Append("	IF EXISTS(SELECT Top 1 LocalID FROM FolderTable WHERE Path=@pOldPath)");
			queryRenameFolder.Append("		BEGIN");
			queryRenameFolder.Append("			IF NOT EXISTS(SELECT Top 1 LocalID FROM FolderTable WHERE Path=@pPath)");
			queryRenameFolder.Append("				BEGIN");
			queryRenameFolder.Append("					UPDATE FolderTable");
			queryRenameFolder.Append("					SET Path = @pPath, Description = @pDescription");
			queryRenameFolder.Append("					WHERE Path=@pOldPath");
			queryRenameFolder.Append("				END");
			queryRenameFolder.Append("				ELSE");
			queryRenameFolder.Append("				BEGIN");
			queryRenameFolder.Append("					UPDATE Network");
			queryRenameFolder.Append("					SET ToGlobalID=@pToGlobalID");
			queryRenameFolder.Append("					WHERE ToGlobalID IN ");
			queryRenameFolder.Append("					(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN");
			queryRenameFolder.Append("					(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath))");
			queryRenameFolder.Append("					AND FromGlobalID NOT IN");
			queryRenameFolder.Append("					(SELECT ALL FromGlobalID FROM Network WHERE");
			queryRenameFolder.Append("					ToGlobalID=@pToGlobalID AND FromGlobalID IN");
			queryRenameFolder.Append("					(SELECT ALL FromGlobalID FROM Network WHERE ToGlobalID=@pToGlobalID))");
			queryRenameFolder.Append("					DELETE FROM Network WHERE ToGlobalID IN");
			queryRenameFolder.Append("					(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN");
			queryRenameFolder.Append("					(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath))");
			queryRenameFolder.Append("					DELETE FROM GlobalID WHERE Type=@pType AND LocalID IN");
			queryRenameFolder.Append("					(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath)");
			queryRenameFolder.Append("					DELETE FROM FolderTable WHERE Path=@pOldPath");
			queryRenameFolder.Append("				END");
			queryRenameFolder.Append("		END");

			StringBuilder queryRenamePathInDb = new StringBuilder();
			queryRenamePathInDb.Append("	IF EXISTS(SELECT TOP 1 LocalID FROM FileTable WHERE Path LIKE @pOldPath)");
			queryRenamePathInDb.Append("		BEGIN");
			queryRenamePathInDb.Append("			SELECT ALL LocalID FROM FileTable WHERE Path LIKE @pOldPath");
			queryRenamePathInDb.Append("		END");
			queryRenamePathInDb.Append("	ELSE");
			queryRenamePathInDb.Append("		BEGIN");
			queryRenamePathInDb.Append("			SELECT 0 LocalID");
			queryRenamePathInDb.Append("		END");



			
			int iUriLocalID=0;
			int iGlobalID=0;
			
			using (SqlConnection connection = new SqlConnection(DBConnection.GetConnectionString()))
			{
				if (connection == null) {return false;}
				try
				{
					for (int i=0; i<10; i++)
					{
						if(connection.State == ConnectionState.Closed) connection.Open();
						else if (connection.State == ConnectionState.Open || connection.State == ConnectionState.Connecting) break;
						System.Threading.Thread.Sleep(200);
					}

					SqlCommand command = connection.CreateCommand();
					command.Connection = connection;

					SqlParameter param;
					param = command.Parameters.Add("@pPath", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pOldPath", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pDescription", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pType", System.Data.SqlDbType.TinyInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pLocalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pFromGlobalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.Input;

					param = command.Parameters.Add("@pToGlobalID", System.Data.SqlDbType.BigInt);
					param.Direction = ParameterDirection.InputOutput;

					// Holds the rewritten path of one file under a renamed folder; the other
					// statements ignore it.
					param = command.Parameters.Add("@pNewPath", System.Data.SqlDbType.NVarChar, 1000);
					param.Direction = ParameterDirection.Input;
					param.Value = "";

					foreach (MagicFolderUri uri in uris_)
					{
						// Each URI is renamed in its own transaction, so a failure rolls back only
						// that URI's changes.
						SqlTransaction transaction = connection.BeginTransaction();
						command.Transaction = transaction;

						string title;
						// When no title is given, the file name part of the new path is used, so
						// "C:\docs\a.txt" gets the description "a.txt".
						if (uri.Title == null || uri.Title == "")
						{
							title = Path.GetFileName(uri.Path);
						}
						else
						{
							title = uri.Title;
						}	

						try
						{
							switch(uri.Type)
							{
								case FileType:
									command.CommandText = queryLocalIDFile.ToString();
									break;
								case FolderType:
									command.CommandText = queryLocalIDFolder.ToString();
									break;
								case WebType:
									command.CommandText = queryLocalIDWeb.ToString();
									break;
								default:
									break;
							}

							// Both paths are set before the lookup, which reads only @pPath, the
							// new path.
							command.Parameters["@pPath"].Value = uri.Path;
							command.Parameters["@pOldPath"].Value = uri.OldPath;
							command.Parameters["@pDescription"].Value = title;
							command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
							command.Parameters["@pLocalID"].Value = 0;
							command.Parameters["@pFromGlobalID"].Value = 0;
							command.Parameters["@pToGlobalID"].Value = 0;

							// 0 here means nothing is stored at the new path yet, so the rename
							// batch will take its in-place UPDATE branch.
							iUriLocalID = Convert.ToInt32(command.ExecuteScalar().ToString());

							//Find the global ID associated to the uri
							command.CommandText = queryGlobalID.ToString();
							// The GlobalID lookup runs only for an existing target. Otherwise
							// iGlobalID is 0, which the in-place branch does not use.
							if (iUriLocalID > 0)
							{
								command.Parameters["@pLocalID"].Value = iUriLocalID;
								command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
								command.Parameters["@pPath"].Value = uri.Path;
								command.Parameters["@pDescription"].Value = title;
								command.Parameters["@pFromGlobalID"].Value = 0;
								command.Parameters["@pToGlobalID"].Value = 0;
								iGlobalID = Convert.ToInt32(command.ExecuteScalar().ToString());
								if (iGlobalID > 0)
								{
									command.Parameters["@pToGlobalID"].Value = iGlobalID;
								}
							}
							else
							{
								iGlobalID = 0;
							}

							// Picks the rename batch for the URI's table.
							switch(uri.Type)
							{
								case FileType:
									command.CommandText = queryRenameFile.ToString();
									break;
								case FolderType:
									command.CommandText = queryRenameFolder.ToString();
									break;
								case WebType:
									// A web URI gets a null command text, so the check below skips
									// the rename statement for it.
									command.CommandText = null;
									break;
								default:
									break;
							}
							if (!string.IsNullOrEmpty(command.CommandText))
							{
								command.Parameters["@pLocalID"].Value = iUriLocalID;
								command.Parameters["@pOldPath"].Value = uri.OldPath;
								command.Parameters["@pType"].Value = Convert.ToInt32(uri.Type);
								command.Parameters["@pPath"].Value = uri.Path;
								command.Parameters["@pDescription"].Value = title;
								command.Parameters["@pFromGlobalID"].Value = 0;
								// @pToGlobalID is the target's GlobalID. Only the merge branch
								// reads it, to redirect the old entry's links.
								command.Parameters["@pToGlobalID"].Value = iGlobalID;
								command.ExecuteNonQuery();
							}

							// After a folder rename, each file stored under the old folder gets a
							// new path: the new folder path plus the rest of its old path. With
							// OldPath "C:\a" and Path "C:\b", "C:\a\s\x.txt" becomes "C:\b\s\x.txt";
							// "C:\ab\x.txt" is not under "C:\a".
							if (uri.Type == FolderType)
							{
								// The matching LocalIDs are collected before any update, because
								// the data reader keeps the connection busy until it is closed;
								// the updates run only after Close.
								ArrayList fileLocalIDArray = new ArrayList();
								string fileLocalIDQuery = "IF EXISTS(SELECT TOP 1 LocalID FROM FileTable WHERE SUBSTRING(Path, 1, LEN(@pOldPath) + 1) = @pOldPath + '\\')";
								fileLocalIDQuery += " SELECT ALL LocalID From FileTable WHERE SUBSTRING(Path, 1, LEN(@pOldPath) + 1) = @pOldPath + '\\'";
								fileLocalIDQuery += " ELSE SELECT 0 LocalID";
								command.CommandText = fileLocalIDQuery;
								// The query returns one row per matching file, or a single row
								// with 0 when none matches, which the loop below skips.
								SqlDataReader reader = command.ExecuteReader();
								try
								{
									while (reader.Read())
									{
										string secondaryUriLocalID = reader["LocalID"].ToString();
										fileLocalIDArray.Add(Convert.ToInt32(secondaryUriLocalID));
									}
								}
								catch (Exception ex)
								{
									// Read errors are dropped. The IDs read up to that point are
									// still updated.
									string message = ex.Message;
								}
								finally 
								{
									if (reader != null) reader.Close();
								}

								foreach (int localID in fileLocalIDArray)
								{
									if (localID == 0) continue; // the query's "no file" row
									command.CommandText = "SELECT Path FROM FileTable WHERE LocalID=" + localID;
									// The file's current stored path is read again so that its
									// part after OldPath can be kept.
									String oldFilePath = command.ExecuteScalar().ToString();
									
									fileLocalIDQuery = "UPDATE FileTable ";
									fileLocalIDQuery = fileLocalIDQuery + "SET Path=@pNewPath";
									fileLocalIDQuery = fileLocalIDQuery+" WHERE LocalID=" + localID;

									command.Parameters["@pNewPath"].Value = uri.Path + oldFilePath.Substring(uri.OldPath.Length);
									command.CommandText = fileLocalIDQuery;
									// Each file update runs in the same transaction as the folder
									// rename, so a failure here also undoes the folder rename.
									command.ExecuteNonQuery();
								}
							}

							transaction.Commit();
							// As in the other URI methods, the flag is overwritten for each URI,
							// so the result tracks the last one.
							bIsSaveCommitted = true;
						}	
						catch (Exception ex)
						{
							bIsSaveCommitted = false;
							if (DBConnection.dbLog != null)
							{
								DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + ex.Message);
								DBConnection.dbLog.Write("Failed To Save " + uri.Path);
							}

							try
							{
								transaction.Rollback();
							} 
							catch (SqlException sqlRE)
							{
								bIsSaveCommitted = false;
								if (DBConnection.dbLog != null)
								{
									DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + sqlRE.Message);
									DBConnection.dbLog.Write("Failed To roll back database changes.");
								}
							}
						}
						finally
						{
							if (command != null)
							{
								command.Dispose();
							}
						}
					}
				} 
				catch (Exception ex)
				{
					bIsSaveCommitted = false;
					System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed)
					{
						connection.Close();
					}
				} 
			} 
			
			// True only when the last URI's rename committed.
			if (bIsSaveCommitted)
			{
				return true;
			}

			return false;
		}

	
		/// <summary>
		/// Searches stored file paths. Every space-separated word must occur somewhere in Path. The
		/// result holds up to 500 MagicFileType entries, newest LastAccess first, with Type "file".
		/// It returns null when there is no database name, the search text is empty or starts with
		/// a space, or an error occurs outside the reader loop.
		/// </summary>
		public ArrayList SearchFilesInDatabase(string s)
		{
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return null;
			}

			bool bIsQueryValid = true;
			ArrayList ret = new ArrayList();
			string[] argv = null;
			using (SqlConnection connection = new SqlConnection(DBConnection.GetConnectionString()))
			{
				if (connection == null) return null;
				try
				{
					for (int i=0; i<10; i++)
					{
						if(connection.State == ConnectionState.Closed) connection.Open();
						else if (connection.State == ConnectionState.Open || connection.State == ConnectionState.Connecting) break;
						System.Threading.Thread.Sleep(200);
					}

					SqlCommand command = connection.CreateCommand();
					command.Connection = connection;
					
					if (s == null || s == "")
					{
						bIsQueryValid=false;
					}
					else
					{
						bIsQueryValid=true;
						// Splitting on single spaces leaves empty strings between repeated spaces;
						// the loop below skips them.
						argv = s.Split(' ');
						// A leading space makes argv[0] empty, so the whole search is treated as
						// invalid and null is returned.
						if (argv == null || argv[0] == "" || argv[0] == null) bIsQueryValid = false;
					}
					
					if (bIsQueryValid)
					{
						// The WHERE clause is completed below. Because argv[0] is not empty, at
						// least one condition is always added.
						string query = "SELECT TOP 500 Path, Description, LastAccess FROM FileTable WHERE ";
						int argIndex = 0;
						foreach (string arg in argv)
						{
							if (arg != null && arg != "")
							{
								string paramName = "@pArg" + argIndex;
								// Each word becomes its own parameter wrapped in wildcards.
								// "report 2020" gives "Path LIKE @pArg0 AND Path LIKE @pArg1" with
								// values "%report%" and "%2020%".
								command.Parameters.Add(paramName, System.Data.SqlDbType.NVarChar, 1000).Value = "%" + arg + "%";
								if (argIndex == 0)
								{
									query += "Path LIKE " + paramName;
								}
								else
								{
									query += " AND Path LIKE " + paramName;
								}
								argIndex++;
							}
						}
						// The newest LastAccess comes first, so TOP 500 keeps the 500 most recent
						// matches.
						query += " ORDER BY lastaccess DESC";
						command.CommandText = query;

						SqlDataReader reader = command.ExecuteReader();
						try 
						{
							// MagicFileType is a value type, so each Add stores a copy, and
							// reusing one variable does not make the stored rows change together.
							MagicFileType magicFile;
							while(reader.Read())
							{
								magicFile.Path = reader["Path"].ToString();
								magicFile.Time = reader["LastAccess"].ToString();
								magicFile.Description = reader["Description"].ToString();
								magicFile.Type = "file";
								ret.Add(magicFile);
							}
						}
						catch(Exception ex)
						{
							// A read error ends the loop, and the rows read so far are returned.
							string message = ex.Message;
						}
						finally 
						{
							if (reader != null) reader.Close();
							if (command != null) command.Dispose();
						}
					}
				} 
				catch (Exception ex)
				{
					// Errors such as a failed Open are shown in a message box, and the method
					// returns null.
					bIsQueryValid = false;
					System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed)
					{
						connection.Close();
					}
				} 
			} 	
			// An empty list means a valid search that found nothing; null means there was no
			// search or it failed.
			if (bIsQueryValid)
			{
				return ret;
			}
			return null;
		}

		/// <summary>
		/// Searches stored web pages. A page matches when its URL contains every word, or when its
		/// Title contains every word. It returns up to 500 entries with Type "web", newest first,
		/// and returns null in the same cases as SearchFilesInDatabase.
		/// </summary>
		public ArrayList SearchWebInDatabase(string s)
		{
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return null;
			}

			bool bIsQueryValid = true;
			ArrayList ret = new ArrayList();
			string[] argv = null;
			using (SqlConnection connection = new SqlConnection(DBConnection.GetConnectionString()))
			{
				if (connection == null) return null;
				try
				{
					for (int i=0; i<10; i++)
					{
						if(connection.State == ConnectionState.Closed) connection.Open();
						else if (connection.State == ConnectionState.Open || connection.State == ConnectionState.Connecting) break;
						System.Threading.Thread.Sleep(200);
					}

					SqlCommand command = connection.CreateCommand();
					command.Connection = connection;
					
					if (s == null || s == "")
					{
						bIsQueryValid=false;
					}
					else
					{
						bIsQueryValid=true;
						argv = s.Split(' ');
						if (argv == null || argv[0] == "" || argv[0] == null) bIsQueryValid = false;
					}
					
					if (bIsQueryValid)
					{
						string query = "SELECT TOP 500 URL, Title, LastAccess FROM WebPage WHERE ";
						int argIndex = 0;
						foreach (string arg in argv)
						{
							if (arg != null && arg != "")
							{
								string paramName = "@pArg" + argIndex;
								command.Parameters.Add(paramName, System.Data.SqlDbType.NVarChar, 1000).Value = "%" + arg + "%";
								if (argIndex == 0)
								{
									// The URL conditions are wrapped in parentheses so that the
									// AND group stays apart from the OR added for titles.
									query += "(URL LIKE " + paramName;
								}
								else
								{
									query += " AND URL LIKE " + paramName;
								}
								argIndex++;
							}
						}
						query += ")";

						// The title group reuses the same @pArgN parameters, numbered in the same
						// order. "a b" gives "(URL LIKE @pArg0 AND URL LIKE @pArg1) OR (Title LIKE
						// @pArg0 AND Title LIKE @pArg1)".
						int titleIndex = 0;
						foreach (string arg in argv)
						{
							if (arg != null && arg != "")
							{
								string paramName = "@pArg" + titleIndex;
								if (titleIndex == 0)
								{
									query += " OR (Title LIKE " + paramName;
								}
								else
								{
									query += " AND Title LIKE " + paramName;
								}
								titleIndex++;
							}
						}
						query += ")";

						query += " ORDER BY lastaccess DESC";
						command.CommandText = query;

						SqlDataReader reader = command.ExecuteReader();
						try 
						{
							MagicFileType magicFile;
							while(reader.Read())
							{
								// The URL goes into Path and the page title into Description, so
								// callers read web results the same way as file results.
								magicFile.Path = reader["URL"].ToString();
								magicFile.Time = reader["LastAccess"].ToString();
								magicFile.Description = reader["Title"].ToString();
								magicFile.Type = "web";
								ret.Add(magicFile);
							}
						}
						catch(Exception ex)
						{
							string message = ex.Message;
						}
						finally 
						{
							if (reader != null) reader.Close();
							if (command != null) command.Dispose();
						}
					}
				} 
				catch (Exception ex)
				{
					bIsQueryValid = false;
					System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed)
					{
						connection.Close();
					}
				} 
			} 	
			if (bIsQueryValid)
			{
				return ret;
			}
			return null;
		}

		/// <summary>
		/// Searches stored folder paths with the same word matching as SearchFilesInDatabase. It
		/// returns up to 500 entries with Type "folder", newest first, or null in the same cases.
		/// </summary>
		public ArrayList SearchFoldersInDatabase(string s)
		{
			if (DBConnection.DatabaseName == null || DBConnection.DatabaseName == "")
			{
				return null;
			}

			bool bIsQueryValid = true;
			ArrayList ret = new ArrayList();
			string[] argv = null;
			using (SqlConnection connection = new SqlConnection(DBConnection.GetConnectionString()))
			{
				if (connection == null) return null;
				try
				{
					for (int i=0; i<10; i++)
					{
						if(connection.State == ConnectionState.Closed) connection.Open();
						else if (connection.State == ConnectionState.Open || connection.State == ConnectionState.Connecting) break;
						System.Threading.Thread.Sleep(200);
					}

					SqlCommand command = connection.CreateCommand();
					command.Connection = connection;
					
					if (s == null || s == "")
					{
						bIsQueryValid=false;
					}
					else
					{
						bIsQueryValid=true;
						argv = s.Split(' ');
						if (argv == null || argv[0] == "" || argv[0] == null) bIsQueryValid = false;
					}
					
					if (bIsQueryValid)
					{
						string query = "SELECT TOP 500 Path, Description, LastAccess FROM FolderTable WHERE ";
						int argIndex = 0;
						foreach (string arg in argv)
						{
							if (arg != null && arg != "")
							{
								string paramName = "@pArg" + argIndex;
								command.Parameters.Add(paramName, System.Data.SqlDbType.NVarChar, 1000).Value = "%" + arg + "%";
								if (argIndex == 0)
								{
									// The first word opens the condition and each later word adds
									// an AND, so every word must appear in the folder path.
									query += "Path LIKE " + paramName;
								}
								else
								{
									query += " AND Path LIKE " + paramName;
								}
								argIndex++;
							}
						}
						query += " ORDER BY lastaccess DESC";
						command.CommandText = query;

						SqlDataReader reader = command.ExecuteReader();
						try 
						{
							MagicFileType magicFile;
							while(reader.Read())
							{
								magicFile.Path = reader["Path"].ToString();
								magicFile.Time = reader["LastAccess"].ToString();
								magicFile.Description = reader["Description"].ToString();
								magicFile.Type = "folder";
								ret.Add(magicFile);
							}
						}
						catch(Exception ex)
						{
							string message = ex.Message;
						}
						finally 
						{
							if (reader != null) reader.Close();
							if (command != null) command.Dispose();
						}
					}
				} 
				catch (Exception ex)
				{
					bIsQueryValid = false;
					System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed)
					{
						connection.Close();
					}
				} 
			} 	
			if (bIsQueryValid)
			{
				return ret;
			}
			return null;
		}

		/// <summary>
		/// Queues a URI for the next Save, Wipe or Rename call, creating the list on first use. The
		/// queue is never cleared here, so later calls process these entries again.
		/// </summary>
		public void AddUri(string path)
		{
			if (uris_ == null)
			{
				uris_ = new ArrayList();
			}
			uris_.Add(new MagicFolderUri(path));
		}

		/// <summary>
		/// Same as the path-only overload, but with a title. The title becomes the stored
		/// description or page title.
		/// </summary>
		public void AddUri(string path, string title)
		{
			if (uris_ == null)
			{
				uris_ = new ArrayList();
			}
			uris_.Add(new MagicFolderUri(path, title));
		}


		/// <summary>
		/// Queues a URI for RenameUriToDatabase, which reads the old path as OldPath.
		/// </summary>
		public void AddUri(string path, string title, string oldpath)
		{
			if (uris_ == null)
			{
				uris_ = new ArrayList();
			}
			uris_.Add(new MagicFolderUri(path, title, oldpath));
		}
	}
}
