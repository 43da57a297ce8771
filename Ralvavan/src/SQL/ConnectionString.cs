/*
 * Maps the sqlTypes enum to hard-coded connection strings and to a text form. ConnectionString
 * offers a static lookup that covers all five members. Ralvavan_SqlConnectionString holds a single
 * type, set either from the enum or by parsing the text that sqlTypesToString produces, and builds
 * its string from that type. Both lookups give null for sql2005, and Ralvavan_SqlConnectionString
 * sends Express and DB to the default local-server string.
 */
namespace Ralvavan.SQL
{
	/// <summary>
	/// Summary description for ConnectionString.
	/// </summary>
	public class ConnectionString
	{
        // default SQL Server 
        private sqlTypes type_ = sqlTypes.sql2000;
        /// <summary>
        /// Returns the text form read back by the Ralvavan_SqlConnectionString(string) constructor;
        /// an undefined value gives an empty string.
        /// </summary>
        public string sqlTypesToString(sqlTypes type)
        {
            switch (type)
            {
                case sqlTypes.sql2000: return "sqlTypes.sql2000";
                case sqlTypes.sql2005: return "sqlTypes.sql2005";
                case sqlTypes.vistaDB: return "sqlTypes.vistaDB";
                default:             return "";
            }
        }
        /// <summary>
        /// The parameter type_ hides the instance field of the same name. DB and sql2000 share the
        /// (local) string, Express targets the SQLExpress named instance, sql2005 leaves the result
        /// null, and an undefined value such as (sqlTypes)9 gets the (local) string.
        /// </summary>
        public static string getSring(sqlTypes type_)
        {
            string _string = null;

            switch (type_)
            {
                case sqlTypes.DB:
                case sqlTypes.sql2000:
                    _string = "Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local);Connect Timeout=30; Connection LifeTime=60;";
                    break;
                case sqlTypes.Express:
                    _string = @"Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local)\SQLExpress;Connect Timeout=30; Connection LifeTime=60;";
                    break;
                case sqlTypes.vistaDB:
                    _string = "Data Source =pcsecretary.vdb3; Open Mode = NonexclusiveReadWrite";
                    break;
                case sqlTypes.sql2005:
                    break;
                default:
                    _string = "Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local);Connect Timeout=30; Connection LifeTime=60;";
                    break;
            }
            return _string;
        }
        public void setString(sqlTypes type, string s)
        {
            switch (type)
            {
                case sqlTypes.sql2000:
                    break;
                case sqlTypes.sql2005:
                    break;
                case sqlTypes.vistaDB:
                    break;
            }
        }
	}
	/// <summary>
	/// The numbers for sql2000, sql2005 and vistaDB match those of Registry2.serverType, but the
	/// two enums are separate types, so moving between them needs a cast or their text forms.
	/// </summary>
	public enum sqlTypes
	{
		sql2000 = 1,
        sql2005 = 2,
        vistaDB = 3,
        Express = 4,   // (local)\SQLExpress
        DB = 5         // (local)
	}
	internal class Ralvavan_SqlConnectionString
    
	{
        // default SQL Server 
		private sqlTypes type_ =  sqlTypes.sql2000;
		public Ralvavan_SqlConnectionString(sqlTypes type)
		{
			type_ = type;
		}
		/// <summary>
		/// Parses the text produced by sqlTypesToString; any other input, including the "" returned
		/// for Express or DB, falls back to sql2000. For example, "sqlTypes.vistaDB" sets vistaDB,
		/// while plain "vistaDB" gives sql2000.
		/// </summary>
		public Ralvavan_SqlConnectionString(string type)
		{
			switch(type)
			{
				case "sqlTypes.sql2000":
					type_ = sqlTypes.sql2000;
					break;

                case "sqlTypes.sql2005":
                    type_ = sqlTypes.sql2005;
                    break;
                case "sqlTypes.vistaDB":
                    type_ = sqlTypes.vistaDB;
                    break;

				default:
					type_ = sqlTypes.sql2000;
					break;
			}
		}
        public string sqlTypesToString(sqlTypes type)
        {
            switch (type)
            {
                case sqlTypes.sql2000: return "sqlTypes.sql2000";
                case sqlTypes.sql2005: return "sqlTypes.sql2005";
                case sqlTypes.vistaDB: return "sqlTypes.vistaDB";
                default:             return "";
            }
        }
		public string getSring()
		{
			string _string = null;

			// Unlike the static getSring, Express and DB reach default here and get the (local)
			// string, not the SQLExpress one.
			switch(type_)
			{
                case sqlTypes.sql2000:
                    _string = "Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local);Connect Timeout=30; Connection LifeTime=60;";
                    break;
                case sqlTypes.vistaDB:
                    _string = "Data Source =pcsecretary.vdb3; Open Mode = NonexclusiveReadWrite";
				    break;
                // Leaves _string null, so callers receive null for sql2005.
                case sqlTypes.sql2005:
                    break;
                 default:
						_string = "Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local);Connect Timeout=30; Connection LifeTime=60;";
						break;
				}
			return _string;
		}
	}
}
