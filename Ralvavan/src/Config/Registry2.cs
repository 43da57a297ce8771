/*
 * Reads and writes string settings under HKEY_CURRENT_USER\Software\Ralvavan\PCSecretary, and
 * picks a per-server subkey (sql2000, sql2005 or vistadb) for the server location and the
 * connection string. The static field currentServerType_ selects that subkey. It starts as sql2000
 * and changes only when an instance's currentServerType property is read or written, so callers
 * must touch that property before relying on serverLocation or ConnectionString. Every read and
 * write goes through GetValue and SetValue, which swallow exceptions, so a failure shows up as an
 * empty string or a missing write rather than an error.
 */
using System;
using Microsoft.Win32;

namespace Ralvavan.Config
{
    /// <summary>
    /// Summary description for RegistryUtility.
    /// </summary>
    public class Registry2
    {
        public Registry2()
        {
        }
        // read any setting from current user part of the Registry
        public static RegistryKey key = null;
        /// <summary>
        /// Returns the named value as a string, or "" when the key or value is missing or anything
        /// throws; a non-string value such as a DWORD fails the cast and also yields "".
        /// </summary>
        public static string GetValue(string keyPath, string valueName)
        {
            string value = "";
            try
            {
                // Opened read-only; a missing subkey gives null rather than an exception.
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath);

                if ((key != null) && (key.GetValue(valueName) != null))
                {
                    value = (string)key.GetValue(valueName);
                }
            }
            catch (Exception ex)
            {
                ex.Message.ToString();
            }
            finally
            {
                // Runs whether or not the read succeeded, so the handle is released on every path.
                if (key != null)
                {
                    key.Close();
                }
            }
            return value;
        }
        // write any setting from current user part of the Registry
        public static void SetValue(string sKeyName, string sName, string sValue)
        {
            // Opens the key writable; when it does not exist, CreateSubKey below makes it,
            // together with any missing parent keys.
            RegistryKey RK = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKeyName, true);
            try
            {
                if (RK == null)
                {
                    RK = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKeyName);
                }
                // Passing a string stores a string-typed value, which is what GetValue's cast
                // expects when it reads it back.
                RK.SetValue(sName, sValue);
                RK.Close();
            }
            catch (Exception ex)
            {
                ex.Message.ToString();
            }
            finally
            {
                if (RK != null) RK.Close();
            }
        }
        /// <summary>
        /// Represents the type of SQL server being accessed
        /// by the application.
        /// </summary>
        /// <remarks>
        /// Added enum definition so that the other types
        /// of servers can be supported without too many
        /// changes to existing code base.
        /// </remarks>
        public enum serverType { sql2000 = 1, sql2005 = 2, vistDB = 3 };

        /// <summary>
        /// The default means the sql2000 subkey is used by the static properties until
        /// currentServerType is first accessed on some instance.
        /// </summary>
        private static serverType currentServerType_ = serverType.sql2000;

        /// <summary>
        /// Represents type of server that is being accessed by
        /// this application.
        /// </summary>
        public serverType currentServerType
        {
            get 
            { 
                // Each read refreshes the shared static field from the registry, so reading this
                // property on any instance also redirects serverLocation and ConnectionString. A
                // missing value reads as "", which falls to default and gives sql2000.
                string cst = Registry2.GetValue(@"Software\Ralvavan\PCSecretary",
                       "CurrentServerType");
                switch ( cst )
                {
                    case "sql2000" : 
                        currentServerType_ = serverType.sql2000;
                        break;
                    case "sql2005" : 
                        currentServerType_ = serverType.sql2005;
                        break;
                    // The stored text is "vistaDB" while the enum member is vistDB; the setter
                    // writes the same text, so a set followed by a get returns vistDB.
                    case "vistaDB" : 
                        currentServerType_ = serverType.vistDB;
                        break;
                    default :
                        currentServerType_ = serverType.sql2000;
                        break;
                }
                return currentServerType_;
            }
            set
            {
                // The field is updated before the registry write, so the in-memory selection
                // changes even if SetValue fails silently.
                currentServerType_ = value;
                string cst;
                switch (currentServerType_)
                {
                    case serverType.sql2000:
                        cst = "sql2000";
                        break;
                    case serverType.sql2005:
                        cst = "sql2005";
                        break;
                    case serverType.vistDB:
                        cst = "vistaDB";
                        break;
                    // Reached only for an undefined value such as (serverType)7, which is stored
                    // as "sql2000".
                    default:
                        cst = "sql2000";
                        break;
                }
                Registry2.SetValue(@"Software\Ralvavan\PCSecretary",
    "CurrentServerType", cst);
            }
        }

        // functions to access any value.
        /// <summary>
        /// Provides the location of the database server depending
        /// on the type of server currently in use.
        /// </summary>
        public static string serverLocation
        {
            get
            {
                // Uses the cached field rather than re-reading CurrentServerType, so the result
                // follows the last get or set of currentServerType in this process.
                switch (currentServerType_)
                {
                    case serverType.sql2000: 
                        return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\sql2000", 
                            "ServerLocation");
                    case serverType.sql2005 : 
                        return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\sql2005", 
                            "ServerLocation");
                    case serverType.vistDB : 
                        return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\vistadb", 
                            "ServerLocation");
                    default :
                        return Registry2.GetValue(@"Software\Ralvavan\PCSecretary", 
                            "ServerLocation");
                }
            }
            set
            {
                switch (currentServerType_)
                {
                    case serverType.sql2000:
                        Registry2.SetValue(@"Software\Ralvavan\PCSecretary\sql2000",
                            "ServerLocation", value);
                        break;
                    case serverType.sql2005:
                        Registry2.SetValue(@"Software\Ralvavan\PCSecretary\sql2005",
                            "ServerLocation", value);
                        break;
                    case serverType.vistDB:
                        Registry2.SetValue(@"Software\Ralvavan\PCSecretary\vistadb",
                            "ServerLocation", value);
                        break;
                    default:
                        Registry2.SetValue(@"Software\Ralvavan\PCSecretary",
                            "ServerLocation", value);
                        break;
                }
                // After the per-type write, the same value also goes to the base key, which is the
                // one Registry.serverLocation reads, so both classes see the latest location.
                Registry2.SetValue(@"Software\Ralvavan\PCSecretary",
                    "ServerLocation", value);
            }
        }
        /// <summary>
        /// Unlike serverLocation and ConnectionString, the note and client locations ignore the
        /// server type and always use the base key.
        /// </summary>
        public static string noteLocation
        {
            get
            {
                return Registry2.GetValue(@"Software\Ralvavan\PCSecretary", 
                            "NoteLocation");
            }
            set
            {
                Registry2.SetValue(@"Software\Ralvavan\PCSecretary",
                    "NoteLocation", value);
            }

        }
        public static string clientLocation
        {
            get
            {
                return Registry2.GetValue(@"Software\Ralvavan\PCSecretary", 
                    "ClientLocation");
            }
            set
            {
                Registry2.SetValue(@"Software\Ralvavan\PCSecretary",
                    "ClientLocation", value);
            }
        }
        /// <summary>
        /// Property providing access to the database connection
        /// string based on the currently selected server type.
        /// </summary>
        public static string ConnectionString
        {
            get
            { 
                // An undefined selector reads from the vistadb subkey here, while serverLocation
                // falls back to the base key instead.
                switch ( currentServerType_ )
                {
                case serverType.sql2000:
                    return Registry2.GetValue(
                    @"Software\Ralvavan\PCSecretary\sql2000",
                        "ConnectionString");
                case serverType.sql2005:
                    return Registry2.GetValue(
                    @"Software\Ralvavan\PCSecretary\sql2005",
                        "ConnectionString");
                case serverType.vistDB:
                    return Registry2.GetValue(
                    @"Software\Ralvavan\PCSecretary\vistadb",
                        "ConnectionString");
                default:
                    return Registry2.GetValue(
                    @"Software\Ralvavan\PCSecretary\vistadb",
                        "ConnectionString");
                }
            }
            set
            {
                // Mirrors the getter so that a value written under one server type is read back
                // only while that same type is selected.
                switch (currentServerType_)
                {
                    case serverType.sql2000:
                        Registry2.SetValue(
                        @"Software\Ralvavan\PCSecretary\sql2000",
                        "ConnectionString", value);
                        break;
                    case serverType.sql2005:
                        Registry2.SetValue(
                        @"Software\Ralvavan\PCSecretary\sql2005",
                        "ConnectionString", value);
                        break;
                    case serverType.vistDB:
                        Registry2.SetValue(
                        @"Software\Ralvavan\PCSecretary\vistadb",
                        "ConnectionString", value);
                        break;
                    default:
                        Registry2.SetValue(
                        @"Software\Ralvavan\PCSecretary\vistadb",
                        "ConnectionString", value);
                        break;
                }
            }
        }
    }
}
