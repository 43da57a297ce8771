/*
 * Appends timestamped, typed lines to one log file under a static writer lock, and holds a file
 * entry record. Loads and saves two program settings through SetReader, from an XML config file in
 * the common application data folder. ReadValue turns setting text into one entry of a fixed token
 * list, so a bad or missing value falls back to a known default. The file also declares the
 * structures and the COM interface needed to call IOleCommandTarget. LogPath must be set before
 * Write produces output; until then, or after a failed set, Write does nothing.
 */
using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.InteropServices;

#region LOGGER

public enum LogEventType
{
    Information = 0,
    Warning,
    SingleError,
    CriticalError
}

public class Logger
{
    /// <summary>
    /// Timeout passed to AcquireWriterLock in Write: a second writer waits until the first one is
    /// done, also while the first one's error box is open.
    /// </summary>
    public const int iLockTime = Timeout.Infinite;
    
    /// <summary>
    /// Created on first access to Instance. All instances share the one writer lock below.
    /// </summary>
    private static Logger instance = null;

	
    /// <summary>
    /// An empty or blank path turns logging off: Write returns at its first check.
    /// </summary>
    private static String lpath = "";
    /// <summary>
    /// Static, so Write calls from every thread and through every instance are serialized; only the
    /// writer side is ever taken.
    /// </summary>
    private static ReaderWriterLock rwl = new ReaderWriterLock();

    public static Logger Instance
    {
        get
        {
            if (instance == null)
                instance = new Logger();

            return instance;
        }

    }

    public static String LogPath
    {
        set
        {
            lpath = value;
            // Appends a row of 80 asterisks as a separator before new entries. If that fails, the
            // path is cleared so later Write calls are skipped, and the error is shown in a
            // message box.
            try
            {
                String line = "";
                for (int i = 0; i < 80; i++) line += "*";

                StreamWriter sw = File.AppendText(lpath);
                sw.WriteLine(line);
                sw.Close();
            }
            catch (Exception ex)
            {
                lpath = "";
                MessageBox.Show("Logger.Log: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

        }
        get { return lpath; }
    }

    private Logger() {
    }

    /// <summary>
    /// Gives the one-character tag placed in the second bracket of each line.
    /// </summary>
    private char GetMark(LogEventType let)
    {
        switch (let)
        {
            case LogEventType.Information: return 'i';
            case LogEventType.Warning: return '!';
            case LogEventType.SingleError: return 'e';
            case LogEventType.CriticalError: return 'x';
        }

        // Reached only for values outside the four named members, for example (LogEventType)7.
        return '?';
    }

    public void Write(LogEventType let, String msg)
    {
        // Leaves before the lock is taken, so disabled logging never blocks.
        if (lpath.Trim() == String.Empty)
            return;

        rwl.AcquireWriterLock(iLockTime);
        try
        {
            // Example result: "[<current time in the current culture>] [!] Read settings file:".
            String message = String.Format("[{0}] [{1}] {2}",
                                   System.DateTime.Now, GetMark(let), msg);

            StreamWriter sw = File.AppendText(lpath);
            sw.WriteLine(message);
            sw.Close();
        }
        catch (Exception ex)
        {
            MessageBox.Show("Logger.Log: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        finally
        {
            // Runs in finally so a failed append or a closed error box still frees the lock for
            // waiting writers.
            rwl.ReleaseWriterLock();
        }


    }

}

#endregion

#region CLASSES
/// <summary>
/// Plain holder of one file entry; a new instance has empty strings, size zero and both flags
/// false.
/// </summary>
public class DBFile
{
    private String sFileName;
    private Int64 lFileSize;
    private String sDatabase;
    private bool bLogfile;
    private bool bBackup;
    
    public DBFile() {
        sFileName = "";
        sDatabase = "";
        lFileSize = 0;
        bLogfile = false;
        bBackup = false;
    }

    public String FileName
    {
        get { return sFileName; }
        set { sFileName = value; }
    }

    public String Database
    {
        get { return sDatabase; }
        set { sDatabase = value; }
    }

    public Int64 FileSize
    {
        get { return lFileSize; }
        set { lFileSize = value; }
    }

    public bool IsLogfile
    {
        get { return bLogfile; }
        set { bLogfile = value; }
    }

    public bool IsBackuped
    {
        get { return bBackup; }
        set { bBackup = value; }
    }
}

#endregion

#region SETTINGS
public class SettingsProgram
{
    public String sSQLPath;                       // SQL.Server
    public bool bDebugLog;                        // Debug-Messaging
    
    public String sPath;

    public String sPwdHash;
    public String sPwdHint;

    /// <summary>
    /// The index of each token is its meaning: "False" at 0 and "True" at 1, so the returned text
    /// parses with Convert.ToBoolean.
    /// </summary>
    private String[] sBoolTokens;
    
    /// <summary>
    /// Compares the stored text with each token, trimmed and case-insensitive. Example: " true "
    /// matches index 1 and yields "True", while "yes" matches nothing, is logged as an error and
    /// yields Tokens[DefaultValue]. DefaultValue must be a valid index.
    /// </summary>
    private String ReadValue(ref SetReader cfgAppSettings, String Name, ref String[] Tokens, int DefaultValue, bool bLog)
    {
        int i, iFinded;
        int idef = DefaultValue;
        String log, val;
        try
        {
            val = cfgAppSettings.GetValue(Name);
            
            iFinded = -1;
            for (i = 0; i < Tokens.Length; i++)
            {
                if (val.Trim().ToUpper() == Tokens[i].Trim().ToUpper())
                {
                    iFinded = i;
                    break;
                }
            }
            // A missing key also lands here, because GetValue returns an empty string for it.
            if (iFinded == -1)
            {
                log = String.Format("  {0} = {1} (default) because {2} incorrect", Name, Tokens[DefaultValue] , val);
                if (bLog) Logger.Instance.Write(LogEventType.SingleError, log);
            }
            else
            {
                log = String.Format("  {0} = {1}", Name, Tokens[iFinded]);
                if (bLog) Logger.Instance.Write(LogEventType.Information, log);
            }
        }
        catch (Exception)
        {
            // GetValue throws when the file could not be loaded or has no
            // configuration/appSettings element. It also throws when the matching entry has no
            // value attribute.
            log = String.Format("  {0} = {1} (default)", Name, Tokens[DefaultValue]);
            if (bLog) Logger.Instance.Write(LogEventType.Warning, log);
            // Any negative value keeps idef at DefaultValue below.
            iFinded = -2;
        }

        if (iFinded >= 0) idef = iFinded;

        return Tokens[idef];
    }

    /// <summary>
    /// Returns the stored text as is, including an empty string for a missing key. DefaultValue is
    /// used only when GetValue throws.
    /// </summary>
    private String ReadString(ref SetReader cfgAppSettings, String Name, String DefaultValue, bool bLog)
    {
        String val, log;
        try
        {
            val = cfgAppSettings.GetValue(Name);
            log = String.Format("  {0} = {1}", Name, val);
            if (bLog) Logger.Instance.Write(LogEventType.Warning, log);
        }
        catch (Exception)
        {
            val = DefaultValue;
            // An empty default is written as "Empty string" so the log line does not end in a bare
            // "=".
            log = DefaultValue.Length > 0 ? String.Format("  {0} = {1} (default)", Name, DefaultValue) : String.Format("  {0} = {1} (default)", Name, "Empty string");
            if (bLog) Logger.Instance.Write(LogEventType.Warning, log);
        }
        return val;
    }
 
    /// <summary>
    /// Reading of program settings file
    /// </summary>
    /// <returns>True if OK / False in critical errors</returns>
    public bool ReadSettings(bool bLogValues)
    {
        // The helpers and loadFromConfig catch their own errors, so false comes only from a
        // failure outside them.
        bool bResult = true;
        bool oldDebug = this.bDebugLog;
        String oldPath = this.sSQLPath;
        String oldPwd =  this.sPwdHash;
        

        try
        {
            Logger.Instance.Write(LogEventType.Warning, "Read settings file:");
            SetReader cfgAppSettings = new SetReader();

            cfgAppSettings.loadFromConfig(this.sPath);

            this.bDebugLog = Convert.ToBoolean(ReadValue(ref cfgAppSettings, "Mode.Debug", ref sBoolTokens, 1, bLogValues));
            // Passing the current value as the default keeps the server path unchanged when it
            // cannot be read.
            this.sSQLPath = ReadString(ref cfgAppSettings, "SQL.Server", oldPath, bLogValues);
        }
        catch (Exception ex)
        {
            bResult = false; // stop working

            if (bLogValues)
            {
                Logger.Instance.Write(LogEventType.SingleError, "Read settings exception - all default:" + ex.Message);
                // Values are restored only when bLogValues is true.
                this.bDebugLog = oldDebug;
                this.sSQLPath = oldPath;
                this.sPwdHash = oldPwd;

                if (bLogValues)
                {
                    Logger.Instance.Write(LogEventType.Information, "  Mode.Debug = " + this.bDebugLog.ToString());
                    Logger.Instance.Write(LogEventType.Information, "  SQL.Server = " + this.sSQLPath);
                }
            }
        }

        return bResult;
    }


    public SettingsProgram()
    {
        sBoolTokens = new String[] { "False", "True" };

        this.bDebugLog = false;
        this.sSQLPath = "";
        this.sPwdHash = "";
        this.sPwdHint = "";
        // Example: C:\Tools\PSU.exe gives <CommonApplicationData>\RALVAVAN\psu.config.
        String cfgFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\RALVAVAN\\"; 
        String cfgName = Path.GetFileNameWithoutExtension(Application.ExecutablePath.ToLower());
        try
        {
            // If the folder cannot be created, the config sits beside the executable. Example:
            // C:\Tools\PSU.exe gives c:\tools\psu.exe.config.
            if (!Directory.Exists(cfgFolder))
                Directory.CreateDirectory(cfgFolder);

            sPath = cfgFolder + cfgName + ".config";
        }
        catch
        {
            sPath = Application.ExecutablePath.ToLower() + ".config";
        }

    }

    /// <summary>
    /// Reloads the file first so that keys other than these two stay as they are. UpdateKey adds a
    /// key that is missing. When the file has no configuration/appSettings element, that add throws
    /// and the exception leaves SaveSettings.
    /// </summary>
    public void SaveSettings()
    {
        SetReader cfgAppSettings = new SetReader();
        cfgAppSettings.loadFromConfig(this.sPath);

        cfgAppSettings.UpdateKey("Mode.Debug", bDebugLog.ToString());
        cfgAppSettings.UpdateKey("SQL.Server", sSQLPath);

        cfgAppSettings.saveToConfig();



    }

}
#endregion

#region OLE

/// <summary>
/// ByValTStr with SizeConst 100 marshals rgwz as an inline Unicode buffer of 100 characters, so the
/// structure has a fixed size.
/// </summary>
[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
public struct OLECMDTEXT
{
    public uint cmdtextf;
    public uint cwActual;
    public uint cwBuf;
    [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 100)]
    public string rgwz;
}

[StructLayout(LayoutKind.Sequential)]
public struct OLECMD
{
    public uint cmdID;
    public uint cmdf;
}


/// <summary>
/// ComImport with an IUnknown-based layout: the method order below must match the native vtable,
/// QueryStatus before Exec.
/// </summary>
[
    ComImport,
    Guid("b722bccb-4e68-101b-a2bc-00aa00404770"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    ]
public interface IOleCommandTarget
{
    /// <summary>
    /// SizeParamIndex = 1 tells the marshaler that cCmds gives the length of prgCmds.
    /// </summary>
    void QueryStatus(
        ref System.Guid pguidCmdGroup,
        uint cCmds,
        [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] OLECMD[] prgCmds,
        ref OLECMDTEXT CmdText
    );
    void Exec(
        ref System.Guid pguidCmdGroup,
        uint nCmdId,
        uint nCmdExecOpt,
        ref object pvaIn,
        ref object pvaOut
        );
}

#endregion
