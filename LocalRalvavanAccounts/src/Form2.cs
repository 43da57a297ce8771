/*
 * Shows a window listing the user IDs of the UserTable on two local SQL Server instances. On load,
 * Form2_Load asks getUserIDs for the DB instance and then the Express instance, and adds one row
 * per ID with the instance label beside it. getUserIDs reads every UserID in ascending order as
 * strings. It returns null on any failure, so an unreachable instance is skipped without an error.
 */
using System;
using System.Collections;
using System.Data.SqlClient;
using System.Windows.Forms;

using Ralvavan.SQL;

namespace LocalRalvavanAccounts
{
    /// <summary>
    /// Lists the RALVAVAN accounts (PCSecretary.UserTable) of the local SQL Server instances.
    /// </summary>
    public class Form2 : System.Windows.Forms.Form
    {
        private System.Windows.Forms.ListView listView1;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader columnHeader2;

        public Form2()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.listView1 = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.SuspendLayout();
            // 
            // listView1
            // 
            this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2});
            this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView1.FullRowSelect = true;
            this.listView1.Name = "listView1";
            this.listView1.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "UserID";
            this.columnHeader1.Width = 100;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "SQL Server";
            this.columnHeader2.Width = 180;
            // 
            // Form2
            // 
            this.ClientSize = new System.Drawing.Size(300, 240);
            this.Controls.Add(this.listView1);
            this.Name = "Form2";
            this.Text = "RALVAVAN Local Accounts";
            this.Load += new System.EventHandler(this.Form2_Load);
            this.ResumeLayout(false);
        }

        private void Form2_Load(object sender, EventArgs e)
        {
            // Clearing first means a second Load does not list the same IDs twice.
            listView1.Items.Clear();
            foreach (sqlTypes type in new sqlTypes[] { sqlTypes.DB, sqlTypes.Express })
            {
                ArrayList ids = getUserIDs(type);
                // Null means the instance could not be read; rows from the other instance are
                // still listed.
                if (ids == null)
                    continue;
                foreach (string id in ids)
                {
                    ListViewItem item = new ListViewItem(id);
                    item.SubItems.Add(type == sqlTypes.DB ? "(local)" : @"(local)\SQLExpress");
                    listView1.Items.Add(item);
                }
            }
        }

        /// <summary>
        /// UserIDs (as strings) of PCSecretary.UserTable on the instance the type names, or null
        /// when they can't be read.
        /// </summary>
        public ArrayList getUserIDs(sqlTypes type)
        {
            ArrayList userIDs = new ArrayList();
            try
            {
                using (SqlConnection con = new SqlConnection(ConnectionString.getSring(type)))
                {
                    con.Open();
                    SqlCommand cmd = new SqlCommand("SELECT UserID FROM UserTable order by UserID", con);
                    using (SqlDataReader reader = cmd.ExecuteReader())
                    {
                        // GetValue(0).ToString() accepts any column type, and a DBNull value
                        // becomes an empty string.
                        while (reader.Read())
                            userIDs.Add(reader.GetValue(0).ToString());
                    }
                }
            }
            catch
            {
                // Any exception, from opening the connection to reading a row, yields null; IDs
                // read before the failure are dropped, not returned as a partial list.
                return null;
            }
            return userIDs;
        }
    }
}
