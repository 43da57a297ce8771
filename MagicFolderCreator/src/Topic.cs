/*
 * Finds or creates a topic row: a GlobalID of Type 3 linked through KeyString to a Keyword. Save
 * works on the caller's SqlCommand and connection. It saves the Keyword first, then looks for a
 * Type 3 GlobalID with that keyword. If none exists, it inserts a GlobalID, sets its LocalID to
 * itself and adds the KeyString row with Seq 1. On failure ID is set back to null and the error is
 * logged and rethrown; the command's parameters are cleared either way.
 */
using System;
using System.Text;
using System.Data.SqlClient;

namespace MagicFolderCreator
{
    /// <summary>
    /// A topic is a GlobalID row of Type 3 whose KeyString row names its Keyword.
    /// </summary>
    public class Topic
    {
        private string value_;
        public string Value { get { return this.value_; } }
        private string id_;
        public string ID { get { return this.id_; } }
        public Topic( string strValue )
        {
            this.value_ = strValue;
        }

        /// <summary>
        /// Finds or creates the topic on the caller's command and transaction; ID holds its GlobalID.
        /// </summary>
        public void Save( SqlCommand command )
        {
            Keyword keyword = new Keyword( value_ );
            // keyword.ID is converted to an int below, so it must hold a number after this call.
            keyword.Save( command );

            StringBuilder sql = new StringBuilder();
            // The two fragments are joined by a tab, which SQL Server reads as whitespace.
            sql.Append( "\tSELECT TOP 1 KeyString.GlobalID FROM KeyString INNER JOIN GlobalID ON KeyString.GlobalID=GlobalID.GlobalID" );
            sql.Append( "\tWHERE KeyString.KeywordID=@pKeywordID AND GlobalID.Type=3" );

            try
            {
                command.CommandText = sql.ToString();
                // @pKeywordID stays on the command for the later KeyString INSERT, so it is added
                // only once.
                command.Parameters.Add( "@pKeywordID", System.Data.SqlDbType.Int ).Value = Convert.ToInt32( keyword.ID );
                object found = command.ExecuteScalar();
                if ( found != null )
                {
                    this.id_ = found.ToString();
                    return;
                }

                // Both statements run as one batch; ExecuteScalar returns the new identity, for
                // example "42".
                command.CommandText = "INSERT INTO GlobalID(Type, LastAccess) VALUES(3, GETDATE()) SELECT SCOPE_IDENTITY()";
                this.id_ = command.ExecuteScalar().ToString();

                // KeyString.LocalID is computed from its GlobalID, so the topic's LocalID is its GlobalID.
                command.CommandText = "UPDATE GlobalID SET LocalID=@pGlobalID WHERE GlobalID=@pGlobalID"
                    + "\tINSERT INTO KeyString(GlobalID, KeywordID, Seq) VALUES (@pGlobalID, @pKeywordID, 1)";
                command.Parameters.Add( "@pGlobalID", System.Data.SqlDbType.BigInt ).Value = Convert.ToInt64( this.id_ );
                command.ExecuteNonQuery();
            }
            catch ( System.Exception e )
            {
                this.id_ = null;
                if ( DBConnection.dbLog != null )
                    DBConnection.dbLog.Write( "Topic.Save():\t" + e.Message );
                throw e;
            }
            finally
            {
                // Clearing lets the same command be reused without a duplicate parameter name on
                // the next Save.
                command.Parameters.Clear();
            }
        }
    }
}
