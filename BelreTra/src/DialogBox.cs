using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

namespace BelreTra
{
    /// <summary>
    /// Shows the item of a &lt;RalvavanMessage&gt;&lt;Item&gt;&lt;Type/&gt;&lt;LocalID/&gt;&lt;Description/&gt;&lt;/Item&gt; message.
    /// </summary>
    public class DialogBox : Form
    {
        public DialogBox(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            XmlNode item = doc.SelectSingleNode("/RalvavanMessage/Item");

            Label label = new Label();
            label.Dock = DockStyle.Fill;
            label.Text = "Type: " + item["Type"].InnerText + "\nLocal ID: " + item["LocalID"].InnerText
                       + "\nDescription: " + item["Description"].InnerText;
            Button ok = new Button();
            ok.Text = "OK";
            ok.Dock = DockStyle.Bottom;
            ok.DialogResult = DialogResult.OK;

            this.Controls.Add(label);
            this.Controls.Add(ok);
            this.AcceptButton = ok;
            this.ClientSize = new Size(300, 120);
            this.Text = "Ralvavan Notebook";
        }
    }
}
