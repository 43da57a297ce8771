using System;
using Microsoft.Win32;

public class Win32Registry
{
    /// <summary>
    /// Reads the value sName of the key root\sSubKey into oValue; a missing key or value leaves
    /// oValue unchanged.
    /// </summary>
    public static void ReadRegistry(RegistryKey root, String sSubKey, String sName, ref object oValue)
    {
        using (RegistryKey key = root.OpenSubKey(sSubKey))
        {
            if (key != null)
                oValue = key.GetValue(sName, oValue);
        }
    }
}
