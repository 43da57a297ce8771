// Stand-in for the Windows Script Host shortcut COM (IWshRuntimeLibrary: WshShell, WshShellClass,
// IWshShortcut), which this machine lacks. Only the members RALVAVAN calls. Save() writes a Windows
// shortcut file (the Shell Link binary format: header, LinkInfo with the target as local base path,
// the description and the arguments as string data), the file the product's own .lnk reader reads.
using System;
using System.IO;
using System.Text;

namespace IWshRuntimeLibrary
{
    public interface WshShell
    {
        object CreateShortcut(string PathLink);
    }

    public class WshShellClass : WshShell
    {
        public object CreateShortcut(string PathLink)
        {
            return new WshShortcut(PathLink);
        }
    }

    public interface IWshShortcut
    {
        string TargetPath { get; set; }
        string Arguments { get; set; }
        string Description { get; set; }
        void Save();
    }

    class WshShortcut : IWshShortcut
    {
        private readonly string fullName;
        public WshShortcut(string pathLink) { fullName = pathLink; }

        public string TargetPath { get; set; } = "";
        public string Arguments { get; set; } = "";
        public string Description { get; set; } = "";

        public void Save()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            // ShellLinkHeader: size, CLSID 00021401-0000-0000-C000-000000000046,
            // flags HasLinkInfo | HasName | HasArguments | IsUnicode, then times, size, icon, show command.
            w.Write(0x4C);
            w.Write(new Guid("00021401-0000-0000-C000-000000000046").ToByteArray());
            w.Write(0x02 | 0x04 | 0x20 | 0x80);
            w.Write(new byte[4 + 8 * 3 + 4 + 4]);
            w.Write(1);
            w.Write(new byte[2 + 2 + 4 + 4]);

            // LinkInfo: header (0x24 bytes, with Unicode offsets), VolumeID, local base path, suffix.
            byte[] ansi = Encoding.Default.GetBytes(TargetPath + "\0");
            byte[] unicode = Encoding.Unicode.GetBytes(TargetPath + "\0");
            const int header = 0x24, volume = 0x11;
            int local = header + volume, suffix = local + ansi.Length;
            int localU = suffix + 1, suffixU = localU + unicode.Length;
            w.Write(suffixU + 2);
            w.Write(header);
            w.Write(1);                 // VolumeIDAndLocalBasePath
            w.Write(header);            // VolumeIDOffset
            w.Write(local);
            w.Write(0);                 // no network link
            w.Write(suffix);
            w.Write(localU);
            w.Write(suffixU);
            w.Write(volume); w.Write(3); w.Write(0); w.Write(0x10); w.Write((byte)0);
            w.Write(ansi);
            w.Write((byte)0);
            w.Write(unicode);
            w.Write((short)0);

            // StringData: NAME_STRING, COMMAND_LINE_ARGUMENTS (count of UTF-16 characters, then the characters).
            foreach (string s in new string[] { Description ?? "", Arguments ?? "" })
            {
                w.Write((ushort)s.Length);
                w.Write(Encoding.Unicode.GetBytes(s));
            }
            w.Write(0);                 // no extra data
            File.WriteAllBytes(fullName, ms.ToArray());
        }
    }
}
