// Stand-in for the third-party Pabo.MozBar control (not served by any registry), written from
// its callers in PSBGui and PSUmgr: a vertical bar (MozPane) of items (MozItem), each
// drawn as its image over its text; a click selects the item and raises ItemClick, every change of
// selection raises ItemSelected. Only the members those callers use.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Pabo.MozBar
{
    public delegate void MozItemEventHandler(object sender, MozItemEventArgs e);
    public delegate void MozItemClickEventHandler(object sender, MozItemClickEventArgs e);

    public class MozItemEventArgs : EventArgs
    {
        public MozItemEventArgs(MozItem item) { MozItem = item; }
        public MozItem MozItem { get; private set; }
    }

    public class MozItemClickEventArgs : EventArgs
    {
        public MozItemClickEventArgs(MozItem item) { MozItem = item; }
        public MozItem MozItem { get; private set; }
    }

    /// <summary>Colors the pane uses for its items.</summary>
    public class ItemColors
    {
        public Color Divider = SystemColors.ActiveBorder;
        public Color FocusBackground = SystemColors.ControlLight;
        public Color FocusBorder = SystemColors.ActiveCaption;
        public Color SelectedBackground = SystemColors.ActiveCaption;
        public Color SelectedBorder = SystemColors.Highlight;
    }

    /// <summary>Image of an item in its three states: an index into the pane's ImageList or an own image (-1 / null = none).</summary>
    public class MozItemImages
    {
        public int Normal = -1;
        public int Focus = -1;
        public int Selected = -1;
        public Image NormalImage;
        public Image FocusImage;
        public Image SelectedImage;
    }

    public class MozItem : Control
    {
        private readonly MozItemImages images = new MozItemImages();
        internal bool focused;
        internal bool shown = true;

        public MozItem()
        {
            SetStyle(ControlStyles.Selectable, false);
            SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.ResizeRedraw, true);
            Size = new Size(76, 41);
        }

        public MozItemImages Images { get { return images; } }

        /// <summary>Hidden items keep no place in the bar.</summary>
        public new bool Visible
        {
            get { return base.Visible; }
            set { shown = value; base.Visible = value; if (Parent != null) Parent.PerformLayout(); }
        }

        internal MozPane Pane { get { return Parent as MozPane; } }

        internal bool IsSelected { get { return Pane != null && Pane.SelectedItem == this; } }

        private Image StateImage(int index, Image own)
        {
            if (own != null) return own;
            ImageList list = Pane != null ? Pane.ImageList : null;
            if (index >= 0 && list != null && index < list.Images.Count) return list.Images[index];
            return null;
        }

        internal Image CurrentImage
        {
            get
            {
                Image img = null;
                if (IsSelected) img = StateImage(images.Selected, images.SelectedImage);
                else if (focused) img = StateImage(images.Focus, images.FocusImage);
                return img ?? StateImage(images.Normal, images.NormalImage);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            ItemColors colors = Pane != null ? Pane.ItemColors : new ItemColors();
            Rectangle r = new Rectangle(0, 0, Width - 1, Height - 1);
            if (IsSelected || focused)
            {
                using (Brush b = new SolidBrush(IsSelected ? colors.SelectedBackground : colors.FocusBackground)) e.Graphics.FillRectangle(b, r);
                using (Pen p = new Pen(IsSelected ? colors.SelectedBorder : colors.FocusBorder)) e.Graphics.DrawRectangle(p, r);
            }
            Image img = CurrentImage;
            int y = 2;
            if (img != null)
            {
                e.Graphics.DrawImage(img, (Width - img.Width) / 2, y, img.Width, img.Height);
                y += img.Height + 2;
            }
            TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(0, y, Width, Height - y), ForeColor,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.Top | TextFormatFlags.WordBreak);
        }

        protected override void OnMouseEnter(EventArgs e) { focused = true; Invalidate(); base.OnMouseEnter(e); }
        protected override void OnMouseLeave(EventArgs e) { focused = false; Invalidate(); base.OnMouseLeave(e); }

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            if (Pane != null) Pane.ItemClicked(this);
        }

        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }
    }

    public class MozItemCollection : IEnumerable
    {
        private readonly MozPane owner;
        private readonly ArrayList list = new ArrayList();

        internal MozItemCollection(MozPane owner) { this.owner = owner; }

        public int Count { get { return list.Count; } }

        public MozItem this[int index] { get { return (MozItem)list[index]; } }

        public void Add(MozItem item)
        {
            list.Add(item);
            owner.Controls.Add(item);
            owner.PerformLayout();
        }

        public void AddRange(MozItem[] items)
        {
            foreach (MozItem item in items) Add(item);
        }

        public int IndexOf(MozItem item) { return list.IndexOf(item); }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class MozPane : ScrollableControl, ISupportInitialize
    {
        private readonly MozItemCollection items;
        private readonly ItemColors itemColors = new ItemColors();
        private MozItem selected;
        private ButtonBorderStyle borderStyle = ButtonBorderStyle.Solid;
        private Color borderColor = SystemColors.ControlDark;

        public event MozItemEventHandler ItemSelected;
        public event MozItemClickEventHandler ItemClick;

        public MozPane()
        {
            items = new MozItemCollection(this);
            SetStyle(ControlStyles.Selectable, true);
            SetStyle(ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
            TabStop = true;
        }

        public ImageList ImageList { get; set; }
        public MozItemCollection Items { get { return items; } }
        public ItemColors ItemColors { get { return itemColors; } }
        public bool Theme { get; set; }
        public ButtonBorderStyle BorderStyle { get { return borderStyle; } set { borderStyle = value; Invalidate(); } }
        public Color BorderColor { get { return borderColor; } set { borderColor = value; Invalidate(); } }

        internal MozItem SelectedItem { get { return selected; } }

        public void BeginInit() { }
        public void EndInit() { PerformLayout(); }

        /// <summary>Selects the item at index (raising ItemSelected when the selection changes).</summary>
        public void SelectItem(int index)
        {
            MozItem item = items[index];
            if (item == selected) return;
            MozItem old = selected;
            selected = item;
            if (old != null) old.Invalidate();
            item.Invalidate();
            if (ItemSelected != null) ItemSelected(this, new MozItemEventArgs(item));
        }

        internal void ItemClicked(MozItem item)
        {
            Focus();
            SelectItem(items.IndexOf(item));
            if (ItemClick != null) ItemClick(this, new MozItemClickEventArgs(item));
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            int step = e.KeyCode == Keys.Down ? 1 : e.KeyCode == Keys.Up ? -1 : 0;
            if (step == 0 || items.Count == 0) return;
            int i = selected == null ? 0 : items.IndexOf(selected);
            for (int k = i + step; k >= 0 && k < items.Count; k += step)
                if (items[k].shown) { SelectItem(k); break; }
        }

        protected override bool IsInputKey(Keys keyData)
        {
            return keyData == Keys.Up || keyData == Keys.Down || base.IsInputKey(keyData);
        }

        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            int y = 2;
            foreach (MozItem item in items)
            {
                if (!item.shown) continue;
                item.SetBounds(2, y, Width - 4, item.Height);
                y += item.Height + 2;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (borderStyle != ButtonBorderStyle.None)
                ControlPaint.DrawBorder(e.Graphics, ClientRectangle, borderColor, borderStyle);
        }
    }
}
