using System;
using System.Linq;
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
            // Assigned only after a successful load. After a failed load the document is empty
            // and the name is cleared, so saves fail and are logged.
            sFileName = sFile;
        }
        catch (Exception ex)
        {
            sFileName = null;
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
            // Comment and text nodes, and entries without a key such as <clear/>, are skipped.
            if (elem.Attributes?["key"]?.Value == strKey)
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

        // The first entry with a key is cloned as a template so the new element keeps its name and
        // attributes; with no such entry a new add element is made.
        XmlElement elemInner = (XmlElement)(nodeCfgSetting.SelectSingleNode("*[@key]") ?? xmlDoc.CreateElement("add")).Clone();
        elemInner.SetAttribute("key", strKey);
        elemInner.SetAttribute("value", strValue);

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
        // A copy of the list: removing a node ends the enumeration of the live list.
        foreach (XmlNode elem in nodeCfgSetting.ChildNodes.Cast<XmlNode>().ToList())
        {
            if (elem.Attributes?["key"]?.Value == strKey)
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
            if (elem.Attributes?["key"]?.Value == strKey)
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
            if (elem.Attributes?["key"]?.Value == strKey)
            {
                return elem.Attributes["value"].Value;
            }
        }
        // An absent key yields an empty string, not an exception.
        return string.Empty;
    }
}
