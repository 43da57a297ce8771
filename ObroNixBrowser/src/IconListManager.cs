using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace ObroNix
{
    /// <summary>
    /// Keeps one icon per kind of item (a folder, or a file extension) in a small and a large
    /// image list, at the same index in both.
    /// </summary>
    public class IconListManager
    {
        private Hashtable _extensionList = new Hashtable();
        private ImageList _smallImageList;
        private ImageList _largeImageList;

        public IconListManager(ImageList smallImageList, ImageList largeImageList)
        {
            _smallImageList = smallImageList;
            _largeImageList = largeImageList;
        }

        /// <summary>
        /// Returns the image index of the path's icon, adding the icon on first use.
        /// </summary>
        public int AddFileIcon(string filePath)
        {
            string key = Directory.Exists(filePath) ? "folder" : Path.GetExtension(filePath).ToLower();
            if (_extensionList.ContainsKey(key))
            {
                return (int)_extensionList[key];
            }
            Image image;
            try
            {
                image = Icon.ExtractAssociatedIcon(filePath).ToBitmap();
            }
            catch
            {
                image = new Bitmap(16, 16);
            }
            _smallImageList.Images.Add(image);
            _largeImageList.Images.Add(image);
            int index = _smallImageList.Images.Count - 1;
            _extensionList.Add(key, index);
            return index;
        }
    }
}
