using System;
using System.Collections;

/// <summary>
/// A database found by FormAdd.EnumDatabases, with its files (DBFile) whose names start with
/// FormMain.sPicture.
/// </summary>
public class DBase
{
    private String sDatabase = "";

    public String Database
    {
        get { return sDatabase; }
        set { sDatabase = value; }
    }

    public ArrayList Files = new ArrayList();
}
