/*
 * Writes log lines to a text file named with its creation time in the current directory.
 */
using System;
using System.IO;

namespace MagicFolderCreator
{
    public class Logger
    {
        private StreamWriter log_;
        public Logger()
        {
            string strFilename = "MagicFolderCreator_" + DateTime.Now.ToString("yyyy_MM_dd_hh_mm_ss") + ".txt";
            log_ = new StreamWriter(strFilename);
        }
        public void Write(string logMessage)
        {
            log_.WriteLine(logMessage);
        }
        public void Close()
        {
            // Buffered lines may not reach the file until this is called.
            log_.Close();
        }
    }
}
