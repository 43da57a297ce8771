/*
 * Stores one keyword's text and saves it through a command the caller supplies. The save reuses an
 * existing row's ID or inserts a new row and takes its identity value. The ID stays null until a
 * save succeeds.
 */
using System;
using System.Text;
using System.Data.SqlClient;

namespace MagicFolderCreator
{
    internal class Keyword
    {
        private string value_;
        public string Value { get { return this.value_; } }
        private string id_;
        public string ID { get { return this.id_; } }
        public Keyword( string strValue )
        {
            this.value_ = strValue;
        }

        public void Save( SqlCommand command )
        {
            StringBuilder sql = new StringBuilder();
            // Either branch returns a single value, the existing KeywordID or the new row's
            // SCOPE_IDENTITY, which ExecuteScalar then reads.
            sql.Append( "\tIF EXISTS(SELECT 1 FROM Keyword WHERE Keyword.Keyword=@pKeyword)" );
            sql.Append( "\tBEGIN\t" );
            sql.Append( "\t\tSelect Top 1 Keyword.KeywordID FROM Keyword\tWHERE Keyword.Keyword=@pKeyword" );
            sql.Append( "\tEND" );
            sql.Append( "\tELSE" );
            sql.Append( "\tBEGIN" );
            sql.Append( "\t\tINSERT INTO Keyword(Keyword) VALUES (@pKeyword) select SCOPE_IDENTITY()" );
            sql.Append( "\tEND" );

            try
            {
                command.CommandText = sql.ToString();

                SqlParameter param = command.Parameters.Add( "@pKeyword", System.Data.SqlDbType.NVarChar, 255 );
                param.Direction = System.Data.ParameterDirection.Input;
                param.Value = value_;

                this.id_ = command.ExecuteScalar().ToString();
            }
            catch ( System.Exception e )
            {
                // On failure the ID is cleared, the error is logged when a logger is set, and the
                // exception is rethrown.
                this.id_ = null;
                if ( DBConnection.dbLog != null )
                    DBConnection.dbLog.Write( "Keyword.Save():\t" + e.Message );
                throw e;
            }
            finally
            {
                // Clearing the parameters lets the same command be reused for the next keyword
                // without adding a second @pKeyword.
                command.Parameters.Clear();
            }
        }
    }
}
