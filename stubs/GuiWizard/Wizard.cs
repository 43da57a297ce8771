// Stand-in for the third-party Gui.Wizard control (not served by any registry), written from its
// caller PSImport: a Wizard shows one WizardPage of its Pages at a time above a row of Back,
// Next, Finish and Cancel buttons. Next raises the page's CloseFromNext with the next page; a
// handler that sets e.Page to another page (e.g. the current one) decides where the wizard goes.
// Finish (on a page with IsFinishPage) and Cancel close the form. InfoContainer and Header are the
// page decorations (image with a title, description). Only the members that caller uses.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Gui.Wizard
{
    public delegate void PageEventHandler(object sender, PageEventArgs e);

    public class PageEventArgs : EventArgs
    {
        public PageEventArgs(WizardPage page) { Page = page; }
        /// <summary>The page the wizard moves to; a handler may set it (to stay, the current page).</summary>
        public WizardPage Page { get; set; }
    }

    public class WizardPage : Panel
    {
        public bool IsFinishPage { get; set; }
        public event PageEventHandler CloseFromNext;

        internal void OnCloseFromNext(PageEventArgs e)
        {
            if (CloseFromNext != null) CloseFromNext(this, e);
        }
    }

    public class Wizard : UserControl
    {
        public readonly List<WizardPage> Pages = new List<WizardPage>();
        readonly Button back = new Button { Text = "< &Back" }, next = new Button { Text = "&Next >" },
            finish = new Button { Text = "&Finish" }, cancel = new Button { Text = "Cancel" };
        WizardPage page;

        public Wizard()
        {
            var bar = new Panel { Dock = DockStyle.Bottom, Height = 48 };
            int x = 200;
            foreach (var b in new[] { back, next, finish, cancel })
            {
                b.Location = new Point(x, 12);
                b.Size = new Size(75, 23);
                bar.Controls.Add(b);
                x += 84;
            }
            Controls.Add(bar);
            back.Click += (s, e) => Go(Pages.IndexOf(page) - 1);
            next.Click += (s, e) => Next();
            finish.Click += (s, e) => CloseForm();
            cancel.Click += (s, e) => CloseForm();
        }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            // A page fills what the button row leaves: it is docked last, so it comes first.
            if (e.Control is WizardPage) { e.Control.Visible = e.Control == page; e.Control.BringToFront(); }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (page == null) Go(0);
        }

        void Next()
        {
            int i = Pages.IndexOf(page);
            if (i < 0 || i + 1 >= Pages.Count) return;
            var args = new PageEventArgs(Pages[i + 1]);
            page.OnCloseFromNext(args);
            Go(Pages.IndexOf(args.Page));
        }

        void Go(int i)
        {
            if (i < 0 || i >= Pages.Count) return;
            if (page != null && page != Pages[i]) page.Visible = false;
            page = Pages[i];
            page.Visible = true;
            back.Enabled = i > 0 && !page.IsFinishPage;
            next.Enabled = i + 1 < Pages.Count && !page.IsFinishPage;
            finish.Enabled = page.IsFinishPage;
            cancel.Enabled = !page.IsFinishPage;
        }

        void CloseForm()
        {
            var f = FindForm();
            if (f != null) f.Close();
        }
    }

    /// <summary>Welcome/finish page body: an image strip on the left, the page title beside it.</summary>
    public class InfoContainer : UserControl
    {
        readonly PictureBox picture = new PictureBox { Location = new Point(0, 0), Size = new Size(164, 352), SizeMode = PictureBoxSizeMode.StretchImage };
        readonly Label title = new Label { Location = new Point(176, 8), Size = new Size(352, 32), Font = new Font("Tahoma", 12f, FontStyle.Bold) };

        public InfoContainer()
        {
            Controls.Add(picture);
            Controls.Add(title);
        }

        public Image Image { get { return picture.Image; } set { picture.Image = value; } }
        public string PageTitle { get { return title.Text; } set { title.Text = value; } }
    }

    /// <summary>Page header: title, description and an image on the right.</summary>
    public class Header : UserControl
    {
        readonly Label title = new Label { Location = new Point(8, 8), Size = new Size(460, 18), Font = new Font("Tahoma", 8.25f, FontStyle.Bold) };
        readonly Label description = new Label { Location = new Point(24, 28), Size = new Size(444, 32) };
        readonly PictureBox picture = new PictureBox { Location = new Point(476, 8), Size = new Size(48, 48), SizeMode = PictureBoxSizeMode.StretchImage };

        public Header()
        {
            Controls.Add(title);
            Controls.Add(description);
            Controls.Add(picture);
        }

        public string Title { get { return title.Text; } set { title.Text = value; } }
        public string Description { get { return description.Text; } set { description.Text = value; } }
        public Image Image { get { return picture.Image; } set { picture.Image = value; } }
    }
}
