using System;
using System.Xml;


public class SetReader
{
    private XmlDocument xmlDoc;
    private String sFileName;

    public void loadFromConfig(String sFile)
    {
        xmlDoc = new XmlDocument();
        // A null resolver stops the document from fetching external DTDs or entities while
        // loading.
        xmlDoc.XmlResolver = null;
        try
        {
            xmlDoc.Load(sFile);
            // Assigned only after a successful load. After a failed load the document is empty,
            // and saves fail and are logged unless an earlier load succeeded.
            sFileName = sFile;
        }
        catch (Exception ex)
        {
            Logger.Instance.Write(LogEventType.SingleError, "SetReader.loadFromConfig: " + ex.Message);
        }
    }

    public bool KeyExists(string strKey)
    {
        XmlNode nodeCfgSetting = xmlDoc.SelectSingleNode("configuration/appSettings");
        if (nodeCfgSetting == null)
            return false;
        foreach (XmlNode elem in nodeCfgSetting)
        {
            // Comment and text nodes have null Attributes and are skipped.
            if (elem.Attributes != null && elem.Attributes["key"].Value == strKey)
                return true;
        }
        return false;
    }

    public void AddKey(string strKey, string strValue)
    {
        XmlNode nodeCfgSetting = xmlDoc.SelectSingleNode("configuration/appSettings");

        if (KeyExists(strKey))
        {
            UpdateKey(strKey, strValue);
            return;
        }

        // The first entry is cloned as a template so the new element keeps its name and
        // attributes. appSettings must already hold at least one entry with key and value
        // attributes.
        XmlNode elemInner = nodeCfgSetting.FirstChild.Clone();
        elemInner.Attributes["key"].Value = strKey;
        elemInner.Attributes["value"].Value = strValue;

        // Unlike UpdateKey, adding writes the file immediately.
        nodeCfgSetting.AppendChild(elemInner);
        try
        {
            xmlDoc.Save(sFileName);
        }
        catch (Exception ex)
        {
            Logger.Instance.Write(LogEventType.SingleError, "SetReader.AddKey: " + ex.Message);
        }
    }

    public void DeleteKey(string strKey)
    {
        if (!KeyExists(strKey)) return;
        XmlNode nodeCfgSetting = xmlDoc.SelectSingleNode("configuration/appSettings");
        foreach (XmlNode elem in nodeCfgSetting)
        {
            if (elem.Attributes != null && elem.Attributes["key"].Value == strKey)
                nodeCfgSetting.RemoveChild(elem);
        }
    }

    /// <summary>
    /// Changes only the in-memory document; saveToConfig persists it. Every matching entry is
    /// updated, duplicates included.
    /// </summary>
    public void UpdateKey(string strKey, string newValue)
    {
        if (!KeyExists(strKey))
        {
            AddKey(strKey, newValue);
            return;
        }

        XmlNode nodeCfgSetting = xmlDoc.SelectSingleNode("configuration/appSettings");
        foreach (XmlNode elem in nodeCfgSetting)
        {
            if (elem.Attributes != null && elem.Attributes["key"].Value == strKey)
            {
                elem.Attributes["value"].Value = newValue;
            }
        }
    }

    public void saveToConfig()
    {
        try
        {
            xmlDoc.Save(sFileName);
        }
        catch (Exception ex)
        {
            Logger.Instance.Write(LogEventType.SingleError, "SetReader.saveToConfig: " + ex.Message);
        }
    }


    public string GetValue(string strKey)
    {
        XmlNode nodeCfgSetting = xmlDoc.SelectSingleNode("configuration/appSettings");
        // With no appSettings node this foreach throws, and SettingsProgram relies on that to fall
        // back to defaults.
        foreach (XmlNode elem in nodeCfgSetting)
        {
            if (elem.Attributes != null && elem.Attributes["key"].Value == strKey)
            {
                return elem.Attributes["value"].Value;
            }
        }
        // An absent key yields an empty string, not an exception.
        return string.Empty;
    }
}
