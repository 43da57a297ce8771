using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;

namespace ScreenCap
{
    /// <summary>
    /// Takes a picture of a form and saves it in the note location.
    /// </summary>
    public class Capture
    {
        public Form AppForm;
        public Bitmap CapImage;

        // copy what the screen shows of the form into CapImage
        public void DoCapture()
        {
            CapImage = new Bitmap(AppForm.Width, AppForm.Height);
            using (Graphics g = Graphics.FromImage(CapImage))
                g.CopyFromScreen(AppForm.Location, Point.Empty, AppForm.Size);
        }

        // save CapImage in the note location under a time-stamped name
        public string AutoSave()
        {
            string folder = Ralvavan.Config.Registry2.noteLocation;
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, "Capture " + DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") + ".png");
            using (FileStream stream = File.Create(file))
                CapImage.Save(stream, ImageFormat.Png);
            return file;
        }
    }
}
