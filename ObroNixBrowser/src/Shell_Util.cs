/*
 * Moves each path of a NUL-separated list into the per-user trash and writes a .trashinfo record
 * for it under info/, so a desktop trash view can put the item back. The trash root is
 * XDG_DATA_HOME, or the home folder's .local/share when that variable is unset or empty. Both
 * subfolders are created before any item is handled.
 */
using System;
using System.IO;

namespace Shell_Util
{
    public class Shell_Util
    {
        /// <summary>
        /// Moves the files and folders of a NUL-separated list to the desktop's trash folder
        /// ($XDG_DATA_HOME/Trash, else ~/.local/share/Trash: the item under files/, where it came
        /// from and when under info/), from where they can be restored.
        /// </summary>
        public static void RecycleFiles(string fileList)
        {
            if (fileList == null) return;
            string trash = Environment.GetEnvironmentVariable("XDG_DATA_HOME");
            if (trash == null || trash == "")
            {
                trash = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".local/share");
            }
            string files = Path.Combine(trash, "Trash/files");
            string info = Path.Combine(trash, "Trash/info");
            Directory.CreateDirectory(files);
            Directory.CreateDirectory(info);
            foreach (string item in fileList.Split('\0'))
            {
                // Empty pieces, such as the one after a trailing NUL, are skipped.
                if (item == "") continue;
                // Trimming the separator lets a folder given as "/a/b/" yield "b" as its name
                // rather than an empty string.
                string full = Path.GetFullPath(item).TrimEnd(Path.DirectorySeparatorChar);
                string name = Path.GetFileName(full);
                string target = name;
                // Tries name, then name.2, name.3 and so on until neither files/ nor info/ holds
                // that name, so an item trashed earlier under the same name is kept.
                for (int n = 2; File.Exists(Path.Combine(files, target)) || Directory.Exists(Path.Combine(files, target))
                                || File.Exists(Path.Combine(info, target + ".trashinfo")); n++)
                {
                    target = name + "." + n;
                }
                // The record is written before the move, so an exception from the move ends the
                // method with this record already in info/.
                File.WriteAllText(Path.Combine(info, target + ".trashinfo"), "[Trash Info]\nPath=" + new Uri(full).AbsolutePath
                    + "\nDeletionDate=" + DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss") + "\n");
                if (Directory.Exists(full))
                {
                    Directory.Move(full, Path.Combine(files, target));
                }
                else
                {
                    File.Move(full, Path.Combine(files, target));
                }
            }
        }
    }
}
