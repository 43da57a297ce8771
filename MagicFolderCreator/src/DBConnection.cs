/*
 * Holds a shared connection string and database name and builds the full string from them; also
 * exposes a shared logger that keyword saving writes errors to.
 */
namespace MagicFolderCreator
{
    public class DBConnection
    {
        private static string connection_string = "Persist Security Info=False;Integrated Security=SSPI;server=(local);Connect Timeout=30;Pooling=True; Min Pool Size=1;";
        public static string DatabaseName = "";

        public static string GetConnectionString()
        {
            // A null or empty database name yields an empty string.
            if (DatabaseName != null && DatabaseName != "")
                return connection_string + "database=" + DatabaseName;
            return "";
        }
        public static void SetConnectionString(string connectString, string databaseName)
        {
            connection_string = connectString;
            DatabaseName = databaseName;
        }

        public static Logger dbLog;
    }
}
