using System;
using System.IO;
using System.Text;

namespace FileDescriptors
{
    public class FileDescriptor
    {
        public string fileName;
    }

    /// <summary>
    /// Reads the "FileGroupDescriptorW" clipboard format: a count, then one FILEDESCRIPTORW
    /// (592 bytes, the file name as 260 UTF-16 characters at its end) per item.
    /// </summary>
    public class FileGroupDescriptor
    {
        public static FileDescriptor[] getFileDescriptors(MemoryStream stream)
        {
            byte[] b = stream.ToArray();
            int count = BitConverter.ToInt32(b, 0);
            FileDescriptor[] result = new FileDescriptor[count];
            for (int i = 0; i < count; i++)
            {
                string name = Encoding.Unicode.GetString(b, 4 + i * 592 + 72, 520);
                int end = name.IndexOf('\0');
                result[i] = new FileDescriptor();
                result[i].fileName = end < 0 ? name : name.Substring(0, end);
            }
            return result;
        }
    }
}
