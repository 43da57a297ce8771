using System;
using System.Collections.Generic;
using System.IO;
using ObroNix;

namespace ThumbNail
{
    public enum ThumbNailTypes { file, folder, web }

    /// <summary>
    /// One entry of the portfolio list: a file, a folder or a web link.
    /// </summary>
    public class ThumbNail_2
    {
        public string name = "";
        public string path = "";
        public ThumbNailTypes type = ThumbNailTypes.file;
        public string RecentTime = "";
        public string ModifiedTime = "";
        public string fileSize = "";
    }

    /// <summary>
    /// The portfolio entries, keyed by lower-cased path. A shortcut (.lnk) outside the Notes folder
    /// is kept as the item it points to.
    /// </summary>
    public class ThumbNailList_2
    {
        public Dictionary<string, ThumbNail_2> Items = new Dictionary<string, ThumbNail_2>();

        /// <summary>
        /// Adds the path; returns true when it was not in the list yet.
        /// </summary>
        public bool Add(string path)
        {
            if (path == null || path == "") return false;
            if (Path.IsPathRooted(path) && Path.GetExtension(path).ToLower() == ".lnk"
                && path.ToLower().IndexOf("ralvavan saved files\\notes") < 0)
            {
                string target = new ShellShortcut_2(path).Path;
                if (target != null && target != "") path = target;
            }
            if (Items.ContainsKey(path.ToLower())) return false;

            ThumbNail_2 t = new ThumbNail_2();
            t.path = path;
            t.RecentTime = DateTime.Now.ToShortDateString();
            if (!Path.IsPathRooted(path))
            {
                t.type = ThumbNailTypes.web;
                t.name = path;
            }
            else
            {
                t.name = Path.GetFileName(path);
                if (Directory.Exists(path) || Path.GetExtension(path) == "")
                {
                    t.type = ThumbNailTypes.folder;
                }
                if (Directory.Exists(path) || File.Exists(path))
                {
                    DateTime w = File.GetLastWriteTime(path);
                    t.ModifiedTime = w.ToShortDateString() + " " + w.ToShortTimeString();
                }
                if (File.Exists(path))
                {
                    t.fileSize = ((new FileInfo(path).Length + 1023) / 1024) + " KB";
                }
            }
            Items.Add(path.ToLower(), t);
            return true;
        }
    }
}
