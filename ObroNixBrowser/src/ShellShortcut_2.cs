using System;
using System.IO;
using System.Text;

namespace ObroNix
{
    /// <summary>
    /// Reads a Windows shortcut (.lnk, the Shell Link binary format) and gives the local path it
    /// points to. A file that cannot be read gives an empty Path.
    /// </summary>
    public class ShellShortcut_2
    {
        private string m_path = "";

        public ShellShortcut_2(string linkPath)
        {
            try
            {
                byte[] b = File.ReadAllBytes(linkPath);
                if (BitConverter.ToInt32(b, 0) != 0x4C) return;
                int flags = BitConverter.ToInt32(b, 20);
                int pos = 0x4C;
                // HasLinkTargetIDList: skip the ID list.
                if ((flags & 0x01) != 0) pos += 2 + BitConverter.ToUInt16(b, pos);
                // HasLinkInfo with VolumeIDAndLocalBasePath: local base path + common path suffix.
                if ((flags & 0x02) == 0 || (BitConverter.ToInt32(b, pos + 8) & 1) == 0) return;
                if (BitConverter.ToInt32(b, pos + 4) >= 0x24)
                {
                    m_path = text(b, pos + BitConverter.ToInt32(b, pos + 28), true)
                           + text(b, pos + BitConverter.ToInt32(b, pos + 32), true);
                }
                else
                {
                    m_path = text(b, pos + BitConverter.ToInt32(b, pos + 16), false)
                           + text(b, pos + BitConverter.ToInt32(b, pos + 24), false);
                }
            }
            catch
            {
                m_path = "";
            }
        }

        // A NUL-terminated string, UTF-16 or in the system's ANSI code page.
        private static string text(byte[] b, int start, bool unicode)
        {
            int end = start;
            if (unicode)
            {
                while (b[end] != 0 || b[end + 1] != 0) end += 2;
                return Encoding.Unicode.GetString(b, start, end - start);
            }
            while (b[end] != 0) end++;
            return Encoding.Default.GetString(b, start, end - start);
        }

        /// <summary>
        /// The target path of the shortcut.
        /// </summary>
        public string Path
        {
            get { return m_path; }
        }
    }
}
