// Stand-in for the third-party vbWindowsUI.VSNetMenuProvider component (not served by any registry),
// written from its caller PSUmgr: it gives owner-drawn menu items an image from its ImageList
// (SetImageIndex, -1 = none) and measures and draws each item: image column, text with its mnemonic,
// shortcut at the right, "-" as a separator line, the selected item highlighted. Only the members
// that caller uses.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace vbWindowsUI
{
    public class VSNetMenuProvider : Component
    {
        private readonly Dictionary<MenuItem, int> indexes = new Dictionary<MenuItem, int>();
        private const int ImageColumn = 24;

        public VSNetMenuProvider(IContainer container)
        {
            if (container != null) container.Add(this);
        }

        public ImageList ImageList { get; set; }

        public void SetImageIndex(MenuItem item, int index)
        {
            if (!indexes.ContainsKey(item))
            {
                item.MeasureItem += MeasureItem;
                item.DrawItem += DrawItem;
            }
            indexes[item] = index;
        }

        private Image ItemImage(MenuItem item)
        {
            int index;
            if (ImageList == null || !indexes.TryGetValue(item, out index) || index < 0 || index >= ImageList.Images.Count) return null;
            return ImageList.Images[index];
        }

        private static string ShortcutText(MenuItem item)
        {
            if (!item.ShowShortcut || item.Shortcut == Shortcut.None) return "";
            return TypeDescriptor.GetConverter(typeof(Keys)).ConvertToString((Keys)item.Shortcut);
        }

        private Font bold;

        private Font ItemFont(MenuItem item)
        {
            if (!item.DefaultItem) return SystemInformation.MenuFont;
            return bold ?? (bold = new Font(SystemInformation.MenuFont, FontStyle.Bold));
        }

        private void MeasureItem(object sender, MeasureItemEventArgs e)
        {
            MenuItem item = (MenuItem)sender;
            if (item.Text == "-") { e.ItemHeight = 7; e.ItemWidth = ImageColumn; return; }
            Font font = ItemFont(item);
            Size text = TextRenderer.MeasureText(e.Graphics, item.Text, font);
            Size shortcut = TextRenderer.MeasureText(e.Graphics, ShortcutText(item), font);
            Image img = ItemImage(item);
            e.ItemHeight = Math.Max(text.Height, img != null ? img.Height : 16) + 6;
            e.ItemWidth = ImageColumn + 6 + text.Width + (shortcut.Width > 0 ? 20 + shortcut.Width : 0) + 6;
        }

        private void DrawItem(object sender, DrawItemEventArgs e)
        {
            MenuItem item = (MenuItem)sender;
            Rectangle r = e.Bounds;
            bool selected = (e.State & DrawItemState.Selected) != 0 && item.Enabled;
            e.Graphics.FillRectangle(SystemBrushes.Menu, r);
            e.Graphics.FillRectangle(SystemBrushes.Control, r.X, r.Y, ImageColumn, r.Height);
            if (item.Text == "-")
            {
                int y = r.Y + r.Height / 2;
                e.Graphics.DrawLine(SystemPens.ControlDark, r.X + ImageColumn + 4, y, r.Right - 2, y);
                return;
            }
            if (selected)
            {
                Rectangle h = new Rectangle(r.X + 1, r.Y + 1, r.Width - 3, r.Height - 3);
                e.Graphics.FillRectangle(SystemBrushes.Highlight, h);
                e.Graphics.DrawRectangle(SystemPens.ActiveCaption, h);
            }
            Image img = ItemImage(item);
            if (img != null)
                e.Graphics.DrawImage(img, r.X + (ImageColumn - img.Width) / 2, r.Y + (r.Height - img.Height) / 2, img.Width, img.Height);
            Color color = !item.Enabled ? SystemColors.GrayText : selected ? SystemColors.HighlightText : SystemColors.MenuText;
            Font font = ItemFont(item);
            Rectangle textBox = new Rectangle(r.X + ImageColumn + 6, r.Y, r.Width - ImageColumn - 12, r.Height);
            TextRenderer.DrawText(e.Graphics, item.Text, font, textBox, color, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
            TextRenderer.DrawText(e.Graphics, ShortcutText(item), font, textBox, color, TextFormatFlags.VerticalCenter | TextFormatFlags.Right);
        }
    }
}
