/*
 * Keeps a window of bookmarked files, folders and web addresses in a six-column details list,
 * mirrored by thumbList, which holds one ThumbNail_2 entry per lower-case path. Entries arrive
 * from drag-and-drop, clipboard paste, text blocks split on the "[_|_]" separator, and the public
 * Add and Show methods, and each of these routes ends in the string overload of processData, which
 * classifies the path, checks the disk and builds the row. Context-menu handlers open, rename,
 * copy, cut, recycle or drop entries while keeping thumbList, each row's Tag and its Accessed
 * column in step. Hovering a mail item reads sibling text files into the outlookTips popup.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Drawing.Imaging;
using System.IO;
using Shell_Util;
using System.Collections;
using ThumbNail;
using System.Xml;


namespace ObroNix
{
    /// <summary>
    /// Each row's Tag holds the path or address that processData lower-cased, and most handlers go
    /// from a selected row to its thumbList entry by lower-casing that Tag again before the lookup.
    /// </summary>
    public class ThumbNailControl_2_SpawnOff : Form
    {
        /// <summary>
        /// Built in the constructor over imageList1 (small icons) and imageList2 (large icons);
        /// processData stores the index returned by its AddFileIcon in each new row's ImageIndex.
        /// </summary>
        private IconListManager _iconListManager1;
        private System.ComponentModel.IContainer components;
        private ImageList imageList1;
        private ToolTip toolTip1;
        private ContextMenuStrip contextMenuStrip1;
        private ToolStripMenuItem openToolStripMenuItem;
        private ToolStripMenuItem openWithToolStripMenuItem;
        private ToolStripSeparator toolStripSeparator1;
        private ToolStripMenuItem copyToolStripMenuItem;
        private ToolStripMenuItem pasteToolStripMenuItem;
        private ToolStripMenuItem deleteToolStripMenuItem;
        private ToolStripMenuItem fromRALVAVANToolStripMenuItem;
        private ToolStripMenuItem originalsToolStripMenuItem;
        private ToolStripSeparator toolStripSeparator2;
        private ToolStripMenuItem openTheContainningFolderToolStripMenuItem;
        private ImageList imageList2;
        private ToolStripMenuItem openTheContainingMagicFoldersToolStripMenuItem;
        private ImageList imageList3;
        private ToolStripMenuItem cutToolStripMenuItem;
        public ListView listView1;
        /// <summary>
        /// One popup instance per form, reused for every hover; it is filled with header and body
        /// text, positioned and resized in listView1_ItemMouseHover and hidden in
        /// listView1_MouseLeave.
        /// </summary>
        Form1 outlookTips = new Form1();
        /// <summary>
        /// Static, so it is shared by every instance of this form. It holds the Tag of the last
        /// hovered row so repeated hover events for the same row do not reread its text files, and
        /// it is cleared when the mouse leaves the list without Ctrl held.
        /// </summary>
        static string lastListViewItem = "";
        public void LoadThumbnails(
            object sender,
            System.EventArgs e)
        {
        }

        /// <summary>
        /// Keyed by lower-case path. Its entries must stay in step with the rows of listView1,
        /// which is why Clear, the rename handler and the remove handlers always touch both stores
        /// together.
        /// </summary>
        public ThumbNailList_2 thumbList = new ThumbNailList_2();
        public char[] RALVAVAN_Separator = { '[', '_', '|', '_', ']' };
        /// <summary>
        /// Installed as listView1's ListViewItemSorter in the constructor, which starts it on
        /// column 1 descending; listView1_ColumnClick changes its column and order afterwards.
        /// </summary>
        private RALVAVAN.ColumnSorter.WebBrowser.ListViewColumnSorter lvwColumnSorter = new RALVAVAN.ColumnSorter.WebBrowser.ListViewColumnSorter();

        /// <summary>
        /// Used by split as one five-character separator, not as a set of characters, for text
        /// drops, pastes and note records.
        /// </summary>
        public string UrlInfoSeparator = "[_|_]";

        /// <summary>
        /// InitializeComponent must run first because it creates imageList1, imageList2 and
        /// listView1, which every following line touches.
        /// </summary>
        public ThumbNailControl_2_SpawnOff()
        {
            //  first of all, let us Initialize all components.
            InitializeComponent();
            // The manager is handed both lists before their properties are set below, so it works
            // on the same ImageList objects that the constructor then configures.
            _iconListManager1 = new IconListManager(imageList1, imageList2);


            //  then set the properties for the imageList
            imageList1.ColorDepth = ColorDepth.Depth32Bit;
            imageList2.ColorDepth = ColorDepth.Depth32Bit;
            imageList1.ImageSize = new Size(16, 16);
            // This 32x32 size replaces the 16x16 that the designer code gives imageList2, because
            // the constructor runs after InitializeComponent.
            imageList2.ImageSize = new Size(32, 32);


            // Multiple selection lets the open, copy, cut, drag and remove handlers act on several
            // rows at once.
            listView1.MultiSelect = true;

            this.listView1.DragEnter += new System.Windows.Forms.DragEventHandler(this.listView1_DragEnter);
            this.listView1.DragDrop += new System.Windows.Forms.DragEventHandler(this.listView1_DragDrop);
            this.listView1.DoubleClick += new System.EventHandler(this.listView1_DoubleClick);
            this.listView1.ItemMouseHover += new ListViewItemMouseHoverEventHandler(listView1_ItemMouseHover);
            this.listView1.MouseLeave += new System.EventHandler(this.listView1_MouseLeave);
            this.listView1.AfterLabelEdit += new LabelEditEventHandler(listView1_AfterLabelEdit);
            // Column order equals the subitem order processData builds: 0 Name, 1 Accessed
            // (RecentTime), 2 Path, 3 Revised (ModifiedTime), 4 Type, 5 Size. The rename handler
            // writes index 2 and the open handlers write index 1, so reordering columns here needs
            // matching changes there.
            listView1.Columns.Add("Name", 200);
            listView1.Columns.Add("Accessed", 70);
            listView1.Columns.Add("Path", 230);
            listView1.Columns.Add("Revised", 100);
            listView1.Columns.Add("Type", 50);
            listView1.Columns.Add("Size", 50);
            listView1.View = System.Windows.Forms.View.Details;
            // Label editing is on so that listView1_AfterLabelEdit can rename the underlying file
            // or folder on disk.
            listView1.LabelEdit = true;
           
            listView1.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.listView1_ItemDrag);

            // Assign the ListView column sorter to the ListView control.
            
            listView1.ListViewItemSorter = this.lvwColumnSorter;
            listView1.ColumnClick += new ColumnClickEventHandler(listView1_ColumnClick);
            // set Accessed Column's default sorting order 
            lvwColumnSorter.SortColumn  = 1;
            lvwColumnSorter.Order = SortOrder.Descending;
            // The first sort runs with the default of column 1 (Accessed) in descending order;
            // later clicks on headers go through listView1_ColumnClick.
            listView1.Sort();

        }


        /// <summary>
        /// Copy another ThumbNailControl_2_SpawnOff.ListView.ListViewItemCollection
        /// Without EDIT Properties
        /// </summary>
        /// <param name="lvCollection"></param>
        public void AddListViewItemCollections(ListView.ListViewItemCollection lvCollection)
        {
            // Clear empties both the rows and thumbList first, so this replaces the current
            // contents rather than merging with them.
            Clear();
            foreach (ListViewItem item in lvCollection)
            {
                try
                {
                    // Each source row re-enters through processData with its Tag as path, column 0
                    // as name and column 1 parsed as a date; a row whose Accessed text
                    // Convert.ToDateTime cannot parse throws and is skipped by the empty catch,
                    // and for rooted paths processData replaces the passed name with the file name
                    // anyway.
                    processData((string)item.Tag, item.SubItems[0].Text, Convert.ToDateTime(item.SubItems[1].Text), true);    
                }
                catch (System.Exception )
                {
                }
            }
            // Show() with no arguments is Form.Show, because every Show overload declared in this
            // class takes a path; it makes the window visible once it is filled.
            Show();
            Activate();
        }

        /// <summary>
        /// Clicking the column already sorted flips its order, while clicking another column sorts
        /// that one ascending. Example: with Accessed descending, a click on Accessed gives
        /// ascending; a click on Path then switches to column 2 ascending.
        /// </summary>
        private void listView1_ColumnClick(object sender, ColumnClickEventArgs e)
        {
            // Determine if clicked column is already the column that is being sorted.
            if (e.Column == this.lvwColumnSorter.SortColumn)
            {
                // Reverse the current sort direction for this column.
                if (this.lvwColumnSorter.Order == SortOrder.Ascending)
                {
                    this.lvwColumnSorter.Order = SortOrder.Descending;
                }
                else
                {
                    this.lvwColumnSorter.Order = SortOrder.Ascending;
                }
            }
            else
            {
                // Set the column number that is to be sorted; default to ascending.
                this.lvwColumnSorter.SortColumn = e.Column;
                this.lvwColumnSorter.Order = SortOrder.Ascending;
            }

            // Perform the sort with these new sort options.
            this.listView1.Sort();
        }

     private void outlookTips_MouseEnter(object sender, EventArgs e)
        {
            this.Visible = true;
        }


     private void listView1_MouseLeave(object sender, EventArgs e)
     {
         // Leaving the list with Ctrl held keeps the popup pinned as it is; otherwise the popup is
         // hidden and shrunk, and lastListViewItem is reset so re-entering the same row reads its
         // text files again.
         if (Control.ModifierKeys != Keys.Control)
         {
             outlookTips.Visible = false;
             lastListViewItem = "";
             outlookTips.smallSize();
         }
     }


        /*
         * Returns an arraylist of all selected items in the listview
         */
        public ArrayList SelectedItems()
        {
            // Returns each selected row's Tag as a string, in the order SelectedItems yields them;
            // with nothing selected the result is an empty ArrayList, not null.
            int cntr = listView1.SelectedItems.Count;
            ArrayList results = new ArrayList();

            if (cntr <= 0) return results;// return an empty arrayList

            foreach (ListViewItem i in listView1.SelectedItems)
            {
                results.Add(i.Tag.ToString());
            }
            return results;
        }


        private void listView1_ItemDrag(object sender, ItemDragEventArgs e)
        {
            // Starts a drag of the selected rows; it builds the same data object as
            // copyToolStripMenuItem_Click and also places it on the clipboard before the drag
            // begins.
            int cntr = listView1.SelectedItems.Count;
            if (cntr <= 0) return;
            // copy selected files to clipboard
            ArrayList localfiletoCopy = new ArrayList();
            ArrayList websitetoCopy = new ArrayList();
 
            foreach (ListViewItem item in listView1.SelectedItems)
            {
                try
                {
                    // Tags starting with "http" in any case, which includes "https", are treated
                    // as web addresses; other rooted paths are local items, and anything else is
                    // left out of both groups.
                    if (item.Tag.ToString().ToLower().StartsWith("http"))
                    {
                        websitetoCopy.Add(item.Tag.ToString());
                    }
                    else if (Path.IsPathRooted(item.Tag.ToString()))
                    {
                        localfiletoCopy.Add(item.Tag);
                    }
                }
                catch 
                {
                    MessageBox.Show("Unable to place " + item.Tag + " in the clipboard");
                }
            }/* finish of each list view item */




            DataObject d = new DataObject();
           String filenam = null;
           String html = null;
            #region places files into a file drop list
            // Local items win: when at least one rooted path was selected, only the file drop list
            // is offered, and web addresses in the same selection are not carried.
            if (localfiletoCopy.Count > 0)
            {
                String[] files = new String[localfiletoCopy.Count];
                for (int x = 0; x < localfiletoCopy.Count; x++)
                {
                    files[x] = (String)localfiletoCopy[x];
                }
                try
                {
                    d.SetData(DataFormats.FileDrop, files);

                    Clipboard.SetDataObject(d);
                }
                catch
                {
                    MessageBox.Show("Encountered an issue when trying to copy " + filenam + " to the Clipboard");
                }
            }
            else if (websitetoCopy.Count > 0)
            {
                // Web addresses become one small HTML page with an anchor per address, which
                // clipboardHtml then prefixes with the offset header that the Html clipboard
                // format expects.
                html = "<html><meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\" /> <body>";
                try
                {
                    foreach (String item in websitetoCopy)
                    {
                       html +=   "<a href=\"" + item + "\">" + item + "</a> </br>";
                    }
                    html += "</body></html>";
                    d.SetData(DataFormats.Html, clipboardHtml(html));


                    Clipboard.SetDataObject(d);
                }
                catch 
                {
                    MessageBox.Show("Encountered an issue when trying to copy " + html + " to the Clipboard");
                }

            }
            #endregion
            #region Copy to users system
                      listView1.AllowDrop = false;
                
                // DoDragDrop does not return until the drag ends, so the AllowDrop reset that
                // follows only takes effect once the drop has completed.
                this.DoDragDrop(d, DragDropEffects.Copy);
                /* this was important - note that we actually only want to set allowdrop to false for cross app drops.  
                 * if you are with in the same app it will attempt to create a shortcut, however if you just set allow drop
                 * to false it will cause a an illegal operation on the data its trying to copy (this isn't defined shared class method
                 * so it just doesn't work) however when we set it only on a cross app drop attempt the logic failes and
                 * we get a copy as expected. 
                 */
                listView1.AllowDrop = true;
#endregion
        }


        private void listView1_AfterLabelEdit(object sender, LabelEditEventArgs e)
        {

            String ori_filenam = null;
            String filenam = e.Label;
            String oldName = null;
            String new_fileName = null;
            // A cancelled edit or a null Label leaves the row, the entry and the disk unchanged.
            if (e.CancelEdit || e.Label == null)
                return;
            try
            {
                if (listView1.Items[e.Item].Tag != null)
                {

                    // The Tag is lower-cased because thumbList keys are lower-case paths; a row
                    // with a null Tag leaves ori_filenam null.
                    ori_filenam = listView1.Items[e.Item].Tag.ToString().ToLower();
                }
                if (thumbList.Items.ContainsKey(ori_filenam))
                {
                    oldName = thumbList.Items[ori_filenam.ToLower()].name;
                    ThumbNail_2 thumbnail = thumbList.Items[ori_filenam.ToLower()];

                    // The entry's name, ModifiedTime and RecentTime are written before the rename
                    // checks below, so these values stay changed even when the disk rename is
                    // refused or fails.
                    thumbnail.name = filenam;
                    thumbnail.ModifiedTime = DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString();
                    thumbnail.RecentTime = DateTime.Now.ToShortDateString();

                    if (thumbnail.type == ThumbNailTypes.file || thumbnail.type == ThumbNailTypes.folder)
                    {

                        // The new path keeps the lower-cased directory and appends the typed
                        // label. Example: a Tag of "c:\docs\report.txt" and a label "Plan.txt"
                        // give "c:\docs\Plan.txt".
                        new_fileName = Path.GetDirectoryName(ori_filenam) + @"\" + filenam;
                        // The rename is refused if the new path is already a thumbList key, or if
                        // old and new paths both exist on disk as files or both as directories;
                        // the edit is cancelled so the row keeps its old text.
                        if (thumbList.Items.ContainsKey(new_fileName.ToLower()))
                        {
                            MessageBox.Show("Can not rename to " + filenam + " because it already exists in the same Windows folder.");
                            e.CancelEdit = true;
                            return;
                        }
                        if ((System.IO.File.Exists(new_fileName) && System.IO.File.Exists(ori_filenam))
                            || (Directory.Exists(new_fileName) && Directory.Exists(ori_filenam)))
                        {
                            MessageBox.Show("Can not rename to " + filenam + " because it already exists in the same Windows folder.");
                            e.CancelEdit = true;
                            return;
                        }
                        try
                        {
                            // Files and folders need different move calls; when the old path
                            // exists as neither, no move happens but the entry and row are still
                            // re-pointed below.
                            if (System.IO.File.Exists(ori_filenam))
                            {
                                System.IO.File.Move(ori_filenam, new_fileName);
                            }
                            else if (System.IO.Directory.Exists(ori_filenam))
                            {
                                System.IO.Directory.Move(ori_filenam, new_fileName);
                            }
                        }
                        catch
                        {
                            // A failed move cancels the edit and returns before the entry and row
                            // are touched, so they keep the old path.
                            e.CancelEdit = true;
                            MessageBox.Show("Unable to rename file " + oldName + " to " + filenam);
                            return;
                        }
                        // The entry and row are pointed at the new path once the disk move is done.
                        thumbnail.path = new_fileName;
                        listView1.Items[e.Item].SubItems[2].Text = new_fileName;

                        listView1.Items[e.Item].Tag = new_fileName;
                        // The entry is re-keyed under the new path because thumbList is keyed by
                        // lower-case path.
                        thumbList.Items.Remove(ori_filenam);
                        thumbList.Items.Add(new_fileName.ToLower(), thumbnail);
                    }
                    else if (thumbnail.type == ThumbNailTypes.web)
                    {
                        // Web entries keep their address as key and Tag; only the stored name
                        // changes, and the row text comes from the edit itself.
                        new_fileName = ori_filenam;
                        thumbList.Items[ori_filenam.ToLower()].name = filenam;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any other exception is dropped here and the edited label stays on the row.
                String ex_ = ex.Message;

            }

        }

        private void listView1_ItemMouseHover(object sender, ListViewItemMouseHoverEventArgs e)
        {
            string filename = e.Item.Tag.ToString(); 
            string bodytext,headertext, emailbodypath,emailheaderpath  ;
            headertext = "";
            bodytext ="";
            
            // Files are read only when the hovered row differs from the last one and Ctrl is not
            // held; otherwise both texts stay empty and control falls to the else branch below.
            if (lastListViewItem != e.Item.Tag.ToString() && Control.ModifierKeys != Keys.Control)
            {

                lastListViewItem = e.Item.Tag.ToString();
            if(filename.ToLower().EndsWith(".msg")  || filename.ToLower().EndsWith(".eml"))
            {
                // The last four characters (".msg" or ".eml") are replaced to find sibling text
                // files. Example: "c:\mail\note.msg" gives header "c:\mail\note_.txt" and body
                // "c:\mail\note.txt".
                emailheaderpath = filename.Substring(0, filename.Length-4) +  "_.txt" ;
                emailbodypath = filename.Substring(0, filename.Length-4) +  ".txt" ;
                if (System.IO.File.Exists(emailheaderpath) )
                {
                    // The reader assumes UTF-16 unless a byte order mark says otherwise; a missing
                    // file simply leaves its text empty.
                    using (StreamReader reader = new StreamReader(emailheaderpath, Encoding.Unicode, true))
                    {

                        headertext = reader.ReadToEnd();

                        reader.Close();



                    }
                }
                if (System.IO.File.Exists(emailbodypath))
                {
                    using (StreamReader reader = new StreamReader(emailbodypath, Encoding.Unicode, true))
                    {

                        bodytext = reader.ReadToEnd();



                    }
                }
            }
            } // mouse movement check
                    
            // The popup is filled and shown only when at least one of the two files produced text.
            if (headertext != "" || bodytext != "")
            {
                outlookTips.headerText(headertext);
                outlookTips.bodyText(bodytext);
                //show up the dialog to the right of the listitem if there is enough room otherwise to the left
          
                if (Control.MousePosition.X - outlookTips.Size.Width - 20 > 0)
                {
                    // The popup goes to the left of the pointer when it fits there, at a fixed top
                    // of 100 screen pixels. Example: pointer X 900 and popup width 300 give a left
                    // edge of 580.
                    outlookTips.Location = new Point(Control.MousePosition.X - outlookTips.Size.Width - 20, 100);
                   
                }
                else
                {
                    // Otherwise it goes 20 pixels right of the pointer, and its width depends on
                    // how much of the primary screen remains.
                    outlookTips.Location = new Point(Control.MousePosition.X + 20, 100);
                    System.Drawing.Rectangle workingArea = Screen.PrimaryScreen.Bounds;
                    // If the popup width counted twice plus its left edge reaches the primary
                    // screen width, the popup is narrowed to end 10 pixels before that edge;
                    // otherwise it gets 300. Example: pointer X 100, width 300 gives left 120, and
                    // 300+120+300=720 is below 1920, so the width is 300.
                    if (workingArea.Width <= outlookTips.Width+outlookTips.Location.X + outlookTips.Size.Width)
                    {
                        outlookTips.Size = new System.Drawing.Size(Screen.PrimaryScreen.Bounds.Width -outlookTips.Location.X - 10, outlookTips.Size.Height);
                    }
                    else
                    {
                        outlookTips.Size = new System.Drawing.Size(300, outlookTips.Size.Height);
                    }
                }

                // Holding Ctrl widens the popup to 600 pixels; without Ctrl it returns to its
                // small size before being shown.
                if (Control.ModifierKeys == Keys.Control)
                {
                    outlookTips.Size = new System.Drawing.Size(600, outlookTips.Size.Height);
                }
                else
                {
                    outlookTips.smallSize();
                }
                outlookTips.showUp();
                outlookTips.Activate();
            }
            else
            {

                // Reached on repeated hovers of the same row or for rows with no text files: Ctrl
                // keeps the popup visible and widens it, otherwise it is hidden.
                if (Control.ModifierKeys == Keys.Control)
                {
                    outlookTips.Visible = true;
                    outlookTips.Size = new System.Drawing.Size(600, outlookTips.Size.Height);



                }
                else
                {
                    outlookTips.Visible = false;

                }
            }
            
        }





        private void listView1_Click(object sender, EventArgs e)
        {
            if (listView1.SelectedItems.Count != 1)
                return;
            // Column 3 is the Revised column, and the tip stays for 10000 milliseconds.
            toolTip1.Show("Last Modified:" + listView1.SelectedItems[0].SubItems[3].ToString() + ", " + listView1.SelectedItems[0].Tag.ToString(), listView1, 10000);
        }


        private void listView1_DoubleClick(object sender, System.EventArgs e)
        {
            // Double-click runs openToolStripMenuItem_Click, which updates the Accessed text in
            // place, whereas the Open menu item is wired to openToolStripMenuItem_Click_1, which
            // removes and re-adds the row.
            openToolStripMenuItem_Click(sender, e);
        }




        private void doDragDrop(IDataObject data)
        {
            try
            {
                // Formats are tested in a fixed order: file group descriptor, then Text, then
                // UnicodeText, then FileDrop, so a drag that carries text alongside a file list is
                // handled as text.
                if (data.GetDataPresent(DataFormats.FileDrop)
                    || data.GetDataPresent(DataFormats.Text)
                    || data.GetDataPresent(DataFormats.UnicodeText)
                    || data.GetDataPresent("FileGroupDescriptorW", true))
                {
                    // A drag carrying a file group descriptor takes only this branch, and it is
                    // handled only when a UniformResourceLocator stream comes with it.
                    if (data.GetDataPresent("FileGroupDescriptorW", true))
                    {
                        if (data.GetDataPresent("UniformResourceLocator"))
                        {
                            if (data == null) return;
                            // GetFileNames is given an empty folder, so the names come back
                            // exactly as the descriptors hold them.
                            String[] itempile = GetFileNames(data, "");//get filename(s)
                            if (itempile.Length > 0)
                            {
                                String sanitizeName = itempile[0];
                                try
                                {
                  
                                   // The display name is the descriptor's file name without its
                                   // extension. Example: "Example Page.url" becomes "Example
                                   // Page"; other extensions are removed by
                                   // GetFileNameWithoutExtension.
                                   if( sanitizeName.ToLower().EndsWith(".url"))
                                   {
                                   sanitizeName = sanitizeName.Substring(0,sanitizeName.Length-4);
                                   }
                                   else 
                                   {
                                        sanitizeName = Path.GetFileNameWithoutExtension(sanitizeName);
                                   }
                                }
                                catch 
                                {

                                }
                                MemoryStream ms = (MemoryStream)data.GetData("UniformResourceLocator");
                                // The address bytes are decoded as UTF-8 and cut at the first NUL;
                                // a NUL at index 0 gives _lend 0, which leaves the string whole.
                                String filen = System.Text.Encoding.UTF8.GetString(ms.ToArray());
                                int _lend = filen.IndexOf('\0');
                                if (_lend > 0)
                                {
                                    filen = filen.Substring(0, _lend);
                                }
                                this.Cursor = Cursors.Default;
                                // A web address is not a rooted path, so processData keeps this
                                // sanitized name instead of replacing it with a file name.
                                processData(filen, sanitizeName, System.DateTime.Now,true);

                            }
                            else
                            {
                                ProcessEmails(data);

                            }


                        }
                    }
                    else if (data.GetDataPresent(DataFormats.Text))
                    {
                       String tempstore = data.GetData(DataFormats.Text).ToString();

                       // IndexOf > 0 needs the marker after position 0, so text that begins
                       // exactly with "belretra.exe" goes to the generic text handler instead.
                       if (tempstore.ToLower().IndexOf("belretra.exe") > 0 && tempstore.ToLower().IndexOf("noteid=") > 0)
                       {
                           processBelreTras(tempstore);
                       }
                       else
                       {


                           processTextDrop(data);
                       }
                    }
                    else if (data.GetDataPresent(DataFormats.UnicodeText))
                    {
                        // The same note-record test as the Text branch, applied to Unicode text.
                        String tempstore = data.GetData(DataFormats.UnicodeText).ToString();

                        if (tempstore.ToLower().IndexOf("belretra.exe") > 0 && tempstore.ToLower().IndexOf("noteid=") > 0)
                        {
                            processBelreTras(tempstore);
                        }
                        else
                        {
                            processUnicodeTextDrop(data);
                        }
                    }
                    else if (data.GetDataPresent(DataFormats.FileDrop))
                    {
                        // Reached only when neither text format is present in the drop.
                        processFileDrop(data);
                    }
                }
           }
           catch
            {

            }
            finally
            {
                // Resets the wait cursor that listView1_DragEnter set, also when the drop handling
                // throws.
                this.Cursor = Cursors.Default;

            }
        }


        private void listView1_DragDrop(object sender, DragEventArgs e)
        {

            // All parsing and adding happens in doDragDrop, which swallows its own exceptions.
            e.Effect = DragDropEffects.Copy | DragDropEffects.Link;
            doDragDrop(e.Data);
        }

        private void listView1_DragEnter(object sender, DragEventArgs e)
        {
            // Any data is accepted here with Copy or Link; format filtering happens only at drop
            // time, and the wait cursor stays on until doDragDrop resets it.
            this.Cursor = Cursors.WaitCursor;
            e.Effect = DragDropEffects.Copy | DragDropEffects.Link;
        }



        /*
         * Sometimes paths are passed as File Groups.  This code handles that and when a file group is drug into filename is returned.
         * else it returns null.  
         */
        private static String[] GetFileNames(IDataObject data, String folder)
        {
            // Returns null when there is no data or no "FileGroupDescriptorW" format; otherwise
            // one path per descriptor parsed by FileDescriptors.FileGroupDescriptor, each joined
            // to folder.
            if (data == null) return null;
            if (!data.GetDataPresent("FileGroupDescriptorW")) return null;//there is no file group
            FileDescriptors.FileDescriptor[] fd = FileDescriptors.FileGroupDescriptor.getFileDescriptors(
                (MemoryStream)data.GetData("FileGroupDescriptorW"));//obtain filename
            ArrayList files = new ArrayList();
            foreach (FileDescriptors.FileDescriptor f in fd)
            {
                files.Add(System.IO.Path.Combine(folder, f.fileName));
            }

            return (String[])files.ToArray(typeof(String));
        }



        public bool processTextDrop(IDataObject data)
        {
            try
            {

                String tempstore = data.GetData(DataFormats.Text).ToString();
                // Text drops are split on the whole "[_|_]" sequence. Each non-empty piece is tried
                // as a path and empty pieces are rejected by processData.
                String[] paths = split(tempstore, UrlInfoSeparator);

                // Any exception while reading the text gives false; a successful read returns
                // whatever the batch processData returns.
                return processData(paths, true);

            }

            catch 
            {
                return false;
            }

        }

      
        /// <summary>
        /// Splits a string by a multi-character separator.
        /// </summary>
        /// <param name="input"></param>
        /// <param name="sep"></param>
        /// <returns></returns>
        public static string[] split(string input, string sep)
        {
            // Empty input returns null rather than an empty array.
            if (input.Length < 1)
            {
                return null;
            }
            // Step 1: one pass count
            //
            int cur = 0;
            int next = input.IndexOf(sep);
            int len = next - cur;
            int count = 1;
            // The counting pass adds one piece per separator found, except that a separator ending
            // the input adds none. Example: "a[_|_]b" (7 characters) finds a separator at 1 and
            // nothing from 6, giving count 2; "a[_|_]" stops at index 1, which equals 6-5, giving
            // count 1.
            while (cur < input.Length)
            {
                next = input.IndexOf(sep, cur);
                if (next < 0 || next == input.Length - sep.Length)
                {
                    break;
                }
                count++;
                cur = next + sep.Length;
            }
            // Step 2: allocate
            //
            string[] ret = new string[count];
            // Step 3: copy
            cur = 0;
            next = input.IndexOf(sep);
            len = next - cur;
            // With no separator, or a separator at index 0, the whole input becomes the first
            // element and any remaining slots stay null.
            if (len < 1)
            {
                ret[0] = input;
                return ret;
            }
            // The copy pass takes each piece from cur up to the next separator, and the last piece
            // runs to the end of the input. Trace for "a[_|_]b": piece 1 is Substring(0,1)="a",
            // cur becomes 6, no further separator so next is 7 and len 1, piece 2 is "b".
            for (int i = 1; i <= count; i++)
            {
                if (len >= 1 && cur < input.Length)
                {
                    if (cur + len > input.Length)
                    {
                        len = input.Length - cur;
                    }
                    ret[i - 1] = input.Substring(cur, len);
                }
                else
                {
                    // An empty piece between two adjacent separators is stored as null, and
                    // processData rejects null paths. Example: "a[_|_][_|_]b" gives "a", null,
                    // "b".
                    ret[i - 1] = null;
                }
                cur = next + sep.Length;
                if (cur < input.Length)
                {
                    next = input.IndexOf(sep, cur);
                    if (next < 0)
                    {
                        next = input.Length;
                    }
                    len = next - cur;
                }
            }
            return ret;
        }


        public bool processBelreTras(string text)
        {
            String linkpath;

            String[] parts;
            // The record needs at least four pieces: piece 1 becomes the shortcut arguments, piece
            // 2 the title, piece 3 the icon address; fewer pieces make the indexing below throw.
            parts = split(text, UrlInfoSeparator);

            parts[0].Substring(parts[0].Replace("\\", "\\\\").IndexOf("\\", 0));
            String uri = parts[1];

            String title = parts[2];//For creating .lnk 
            String icon_uri = parts[3]; 
            
            // Characters that Windows does not allow in file names are replaced so the title can
            // name the link file. Example: "A/B: C?" becomes "A_B_ C ".
            title = title.Replace('/', '_');
            title = title.Replace('\\', '_');
            title = title.Replace(':', '_');
            title = title.Replace('?', ' ');
            title = title.Replace('*', '_');
            title = title.Replace('"', ' ');
            title = title.Replace('|', '-');
            title = title.Replace('<', '-');
            title = title.Replace('>', '-');
            // The link lives in a fixed notes folder under the user's Personal folder; processData
            // recognizes that folder by its path text.
            String savedinnotespath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + @"\Ralvavan Saved Files\Notes\";

            linkpath = savedinnotespath + title + @".Lnk";
            // An existing link with this title is reused; a new one is created only when the file
            // is missing.
            if (!System.IO.File.Exists(linkpath))
            {
                IWshRuntimeLibrary.WshShell shell = new IWshRuntimeLibrary.WshShellClass();

                // The shortcut is built through the Windows Script Host COM interface and saved
                // first under a name made from the title's hash code, then moved to the title
                // name; if the hash-named file is absent after Save, the user is told and false is
                // returned.
                IWshRuntimeLibrary.IWshShortcut Shortcut = (IWshRuntimeLibrary.IWshShortcut)shell.CreateShortcut(savedinnotespath + title.GetHashCode() + (".Lnk"));
                Shortcut.TargetPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) + @"\ralvavan\Album Client\BelreTra.exe";
                Shortcut.Arguments = uri;
                // The description joins the icon address and the arguments with their double
                // quotes removed, separated by semicolons.
                Shortcut.Description = icon_uri + "; " + uri.Replace("\"", "") + "; ";
                Shortcut.Save();
  
                if (System.IO.File.Exists(savedinnotespath + title.GetHashCode() + (".Lnk"))) 
                {

                    File.Move(savedinnotespath + title.GetHashCode() + (".Lnk"), linkpath);
                }
                else
                {
                    MessageBox.Show("Can note create Ralvavan Note shortcut. Make sure no special characters in the note title or hard disk is not full.");
                    return false;
                }
            }
           
            if (System.IO.File.Exists(linkpath))
            {

                // Because this path lies in the notes folder, processData does not resolve the
                // .lnk to its target, so the link file itself becomes the entry.
                processData(linkpath, null, System.DateTime.Now, true);
                return true;
            }
            return false;
        }

        public bool processUnicodeTextDrop(IDataObject data)
        {
            try
            {

                // Same as processTextDrop, but reading the UnicodeText format.
                String tempstore = data.GetData(DataFormats.UnicodeText).ToString();
                String[] paths = split(tempstore, UrlInfoSeparator);
                return processData(paths, true);

            }

            catch 
            {
                return false;
            }

        }

        public bool processFileDrop(IDataObject data)
        {
            try
            {
                // A FileDrop carries full paths; a failed cast or any other exception gives false.
                String[] paths = (String[])data.GetData(DataFormats.FileDrop);
                return processData(paths, true);
            }
            catch 
            {
                return false;
            }
        }

        private bool ProcessEmails(IDataObject data)
        {
            return true;
        }



        private bool processData(String path_, String name_, DateTime recentTime_, bool isAddEvent)
        {

            // Converting to a short date string keeps only the date part of recentTime_.
            return processData(path_, name_, recentTime_.ToShortDateString(), isAddEvent);
        }

        private bool processData(String path_, String name_, String recentTime_, bool isAddEvent)
        {

            // Null or empty paths are rejected before anything is added.
            if (path_ == null || path_ == "") return false;
            // The lower-cased path is used for thumbList lookups, the row Tag and the icon, while
            // thumbList.Add below still receives the original path_.
            String path = path_.ToLower();
            int imageIndex = -1;
            bool DoesExist = true;// also used to change the color of the registered item in the list

            try
            {                                                                //If it is a valid file/folder path
                // Rooted paths are checked on disk; anything else, such as a web address, keeps
                // the passed name and stays marked as existing.
                if (System.IO.Path.IsPathRooted(path))
                {//else it may be a website

                    //if it is a file/folder check extensions.
                    if (System.IO.Path.GetExtension(path) == null || System.IO.Path.GetExtension(path) == "")
                    {// if it is folder instead show the folder name
                        // A rooted path without an extension is treated as a folder and named
                        // after its last segment. Example: "c:\docs\v1.2" has the extension ".2",
                        // so it goes down the file branch instead.
                        name_ = System.IO.Path.GetFileName(path);
                        if (System.IO.Directory.Exists(path))
                        {
                            DoesExist = true;
                        }
                        else
                        {
                            DoesExist = false;
                        }
                    }
                    else
                    {

                        // A .lnk outside the notes folder is replaced by its target when
                        // ShellShortcut_2 yields a non-empty Path, and existence is then tested on
                        // that target.
                        if (System.IO.Path.GetExtension(path).ToLower() == ".lnk" && path_.ToLower().IndexOf("ralvavan saved files\\notes") < 0)
                        {
                            ShellShortcut_2 shortcut = new ShellShortcut_2(path);

                            if (shortcut.Path != null && shortcut.Path != "")
                            {
                                path = shortcut.Path;
                            }

                        }
                        // For rooted paths the passed name is always replaced by the file name, so
                        // caller-supplied names only survive for unrooted entries.
                        name_ = System.IO.Path.GetFileName(path);
                        if (System.IO.File.Exists(path))
                        {
                            DoesExist = true;
                        }
                        else
                        {
                            DoesExist = false;
                        }
     
                    }
                    
                }
       
                ListViewItem item = new ListViewItem();


                // A row is built only when thumbList.Add returns true and an entry exists under
                // the lower-case, possibly shortcut-resolved, path; when Add returns false no row
                // is added yet the method still returns true.
                if (thumbList.Add(path_))// Returns true if it is a new Item
                {
                    ThumbNail_2 current ;
                    if (thumbList.Items.ContainsKey(path))
                    {
                        // Only non-null name and time overwrite the entry, so a null keeps
                        // whatever thumbList.Add stored.
                        if (name_ != null)
                        {
                            thumbList.Items[path.ToLower()].name = name_;
                        }
                        if (recentTime_ != null)
                        {
                            thumbList.Items[path.ToLower()].RecentTime = recentTime_;
                        }
                        current = thumbList.Items[path.ToLower()];
                    }
                    else
                    {
                        return false;
                    }
                    // Subitems are added in column order: Accessed, Path, Revised, then Type and
                    // Size below.
                    item.Tag = path;

                    item.Text = current.name;
                    item.SubItems.Add(current.RecentTime);
                    item.SubItems.Add(current.path);
                    item.SubItems.Add(current.ModifiedTime);


                    // The Type column shows the extension, "folder" or "web", and each kind takes
                    // its icon index from AddFileIcon.
                    if (current.type == ThumbNailTypes.file)
                    {
                        item.SubItems.Add(System.IO.Path.GetExtension(path));
                        imageIndex = _iconListManager1.AddFileIcon(path);
                    }
                    else if (current.type == ThumbNailTypes.folder)
                    {
                        item.SubItems.Add("folder");
                        imageIndex = _iconListManager1.AddFileIcon(path);
                    }
                    else if (current.type == ThumbNailTypes.web)
                    {
                       
                        item.SubItems.Add("web");
                        // All web entries share the icon index that AddFileIcon returns for one
                        // fixed .htm path.
                        imageIndex = _iconListManager1.AddFileIcon("c:\\NET.htm");
       
                    }
                    if (current.fileSize != "" || current.fileSize != null)
                    {
                        item.SubItems.Add(current.fileSize);
                    }

                    if (imageIndex > -1)
                    {
                        item.ImageIndex = imageIndex;
                    }


                    // Entries whose file or folder was not found on disk are drawn in gray.
                    if (!DoesExist)
                    {
                        item.ForeColor = System.Drawing.Color.Gray;
                    }
                    // Adding the row is the last step, so an exception earlier leaves no partial
                    // row in the list.
                    listView1.Items.Add(item);
                    
                }// end new item path Add

            }
            catch (System.Exception ex)
            {
                String exc_ = ex.Message;
                return false;
            }
            return true;
        }

        private bool processData(String[] paths_, String[] name_, DateTime[] recentTime_, bool isAddEvent)
        {
            // Name and time arrays, when given, must match paths in length; a mismatch shows a
            // message and returns false before any path is processed.
            if (name_ != null)
            {
                if (name_.Length != paths_.Length)
                {
                    MessageBox.Show("Inconsistent data between paths, name, and recent access time. Failed to process these batch of data. Error ThumbNailControl_EZ #0712091020");
                    return false;
                }
            }
            if (recentTime_ != null)
            {
                if (recentTime_.Length != paths_.Length)
                {
                    MessageBox.Show("Inconsistent data between paths, name, and recent access time. Failed to process these batch of data. Error ThumbNailControl_EZ #0712091020");
                    return false;
                }
            }
            ArrayList arrNewitemAdded = new ArrayList();
            try
            {

                if (name_ != null && recentTime_ != null)
                {
                    // The four loops differ only in which of name and time they pass; each path is
                    // lower-cased first, and paths that were added are collected in
                    // arrNewitemAdded.
                    for (int i = 0; i < paths_.Length; i++)
                    {
                        if (processData(paths_[i].ToLower(), name_[i], recentTime_[i].ToShortDateString(), false))
                        {
                            arrNewitemAdded.Add(paths_[i]);
                        }
                    }
                }
                else if (name_ != null && recentTime_ == null)
                {
                    for (int i = 0; i < paths_.Length; i++)
                    {
                        if (processData(paths_[i].ToLower(), name_[i], null, false))
                        {
                            arrNewitemAdded.Add(paths_[i]);
                        }
                    }
                }
                else if (name_ == null && recentTime_ != null)
                {
                    for (int i = 0; i < paths_.Length; i++)
                    {
                        if (processData(paths_[i].ToLower(), null, recentTime_[i].ToShortDateString(), false))
                        {
                            arrNewitemAdded.Add(paths_[i]);
                        }
                    }
                }
                else if (name_ == null && recentTime_ == null)
                {
                    for (int i = 0; i < paths_.Length; i++)
                    {
                        if (processData(paths_[i].ToLower(), null, null, false))
                        {
                            arrNewitemAdded.Add(paths_[i]);
                        }
                    }
                }
            }
            catch
            {


            }
            // Once the length checks pass the result is true, even if some paths were rejected or
            // an exception ended the loop early.
            return true;
        }

        private bool processData(String[] paths, bool isAddEvent)
        {
            // Path-only batches leave names and times to the per-path rules in processData.
            return processData(paths, null, null, isAddEvent);
        }



        private void fromRALVAVANToolStripMenuItem_Click(object sender, EventArgs e)
        {
            ArrayList aText = new ArrayList();
            if (listView1.SelectedItems.Count < 0)
            {
                return;
            }
            foreach (ListViewItem item_ in listView1.SelectedItems)
            {

                // The row leaves the list and its entry leaves thumbList; nothing on disk changes
                // here.
                listView1.Items.Remove(item_);

                if (thumbList.Items.ContainsKey(item_.Tag.ToString().ToLower()))
                {
                    thumbList.Items.Remove(item_.Tag.ToString().ToLower());
                    aText.Add(item_.Tag.ToString());
                }
            }
       

        }


        private void originalsToolStripMenuItem_Click(object sender, EventArgs e)
        {

            if (listView1.SelectedItems.Count < 0)
            {
                return;
            }
            String fileList = null;
            String fileRealPath;
            foreach (ListViewItem item_ in listView1.SelectedItems)
            {
                try
                {
                    if (item_.Tag == null) continue;
                    fileRealPath = item_.Tag.ToString();
                    if (fileRealPath == null || fileRealPath == "") continue;
                    if (!Path.IsPathRooted(fileRealPath)) continue;
                    if (System.IO.File.Exists(fileRealPath) || System.IO.Directory.Exists(fileRealPath))
                    {
                        fileList += fileRealPath + "\0";

                    }

                }
                catch
                {

                }

            }




            try
            {



                Shell_Util.Shell_Util.RecycleFiles(fileList);

            }
            catch
            {
                MessageBox.Show("RALVAVAN encountered issues for deleteing some of the following files: \"" + fileList + "\". It may be in used.");

            }

            // anyway, erase from bookmark
            fromRALVAVANToolStripMenuItem_Click(sender, e);
        }

        private void openToolStripMenuItem_Click(object sender, EventArgs e)
        {
            
            System.Collections.ArrayList processedList = new System.Collections.ArrayList();


            if (listView1.SelectedItems.Count < 1)
            {
                return;
            }
            // Confirmation is asked only when twelve or more rows are selected.
            if (listView1.SelectedItems.Count > 11)
            {
                DialogResult answer = MessageBox.Show("You try to open more than 10 items. Are you sure?", "Open Confirmation", MessageBoxButtons.YesNo);


                if (answer == DialogResult.No)
                    return;

            }

            foreach (ListViewItem item_ in listView1.SelectedItems)
            {
                String filenam = null;
                try
                {

                    if (item_.Tag == null) continue;
                    if (item_.Tag.ToString() == "") continue;


                    filenam = item_.Tag.ToString().ToLower();
                    // Unrooted Tags are launched when their entry is a web entry or when thumbList
                    // has no entry for them; unrooted non-web entries are skipped, and rooted
                    // paths must exist on disk as a file or folder.
                    if (!Path.IsPathRooted(filenam))
                    {

                        if (thumbList.Items.ContainsKey(filenam))
                        {
                            ThumbNailTypes type = thumbList.Items[filenam.ToLower()].type;

                            if (type == ThumbNailTypes.web)
                            { 
                            

                            }
                            else
                            {
                                continue;
                            }
                        }

                    }
                    else if (!System.IO.File.Exists(filenam) && !Directory.Exists(filenam)) continue;//Neither File nor directory nor???

                    System.Diagnostics.Process.Start("explorer.exe", filenam);
                    if (thumbList.Items.ContainsKey(filenam))
                    {
                        // Opening counts as an access: the entry's RecentTime becomes today's
                        // short date.
                        thumbList.Items[filenam.ToLower()].RecentTime = DateTime.Now.ToShortDateString();
                    }

                    processedList.Add(filenam);

                }
                catch (System.Exception ex)
                {
                    MessageBox.Show("Encountered Issuse when try to open " + filenam + ".Error:" + ex.Message);
                }
            }

            try
            {
                // A second pass sets the Accessed text of each opened row; BeginUpdate holds
                // redrawing until the finally block calls EndUpdate, even after an exception.
                listView1.BeginUpdate();
                foreach (String u in processedList)
                {
                    foreach (ListViewItem _item_ in listView1.Items)
                    {
                        if (_item_.Tag.ToString().ToLower() == u.ToLower())
                        {
                            _item_.SubItems[1].Text = DateTime.Now.ToShortDateString();

                            break;
                        }

                    }
                }
            }
            catch
            {

            }
            finally
            {
                listView1.EndUpdate();
            }

        }

        private void openTheContainningFolderToolStripMenuItem_Click(object sender, EventArgs e)
        {

            
            if (listView1.SelectedItems.Count < 1)
            {
                return;
            }
            if (listView1.SelectedItems.Count > 11)
            {
                DialogResult answer = MessageBox.Show("You try to open more than 10 items. Are you sure?", "Open Confirmation", MessageBoxButtons.YesNo);


                if (answer == DialogResult.No)
                    return;

            }
            foreach (ListViewItem item_ in listView1.SelectedItems)
            {
                String filenam = null;

                try
                {

                    System.Diagnostics.Process prs = new System.Diagnostics.Process();

                    if (item_.Tag == null) continue;
                    if (item_.Tag.ToString() == "") continue;


                    filenam = item_.Tag.ToString().ToLower();
                    if (!Path.IsPathRooted(filenam))
                    {

                        if (thumbList.Items.ContainsKey(filenam))
                        {
                            ThumbNailTypes type = thumbList.Items[filenam.ToLower()].type;
                            if (type == ThumbNailTypes.web)
                            {

                            }
                            else
                            {
                                continue;
                            }
                        }

                    }
                    else if (!System.IO.File.Exists(filenam) && !Directory.Exists(filenam)) continue;//Neither File nor directory nor???


                    // Explorer's /select switch opens the parent folder with the item highlighted;
                    // quotes are removed from the path before it is wrapped in quotes.
                    prs.StartInfo = new System.Diagnostics.ProcessStartInfo("explorer.exe", @"/select,""" + filenam.Replace("\"", "") + "\"");
                    prs.StartInfo.UseShellExecute = true;
                    prs.StartInfo.Verb = "open";
                    prs.StartInfo.CreateNoWindow = false;
                    prs.Start();

                }
                catch (System.Exception ex)
                {
                    MessageBox.Show("Encountered Issuse when try to open " + filenam + ".Error:" + ex.Message);
                }
            }


        }




        protected void OpenFileWith(string path)
        {
            try//just pop up the dialog
            {
                System.Diagnostics.Process popupWith = new System.Diagnostics.Process();

                // rundll32 with shell32's OpenAs_RunDLL shows the Windows "Open with" chooser for
                // the path; the process is started and not waited for.
                popupWith.StartInfo = new System.Diagnostics.ProcessStartInfo("rundll32.exe", string.Format("shell32.dll,OpenAs_RunDLL {0}", path));
                popupWith.StartInfo.UseShellExecute = true;
                popupWith.Start();

                // The entry's RecentTime is updated, then the matching row is removed, given
                // today's date in the Accessed column and added back.
                if (thumbList.Items.ContainsKey(path))
                {
                    thumbList.Items[path.ToLower()].RecentTime = DateTime.Now.ToShortDateString();
                }
                foreach (ListViewItem item_ in listView1.Items)
                {
                    if (item_.Tag.ToString().ToLower() == path.ToLower())
                    {
                        listView1.Items.Remove(item_);
                        item_.SubItems[1].Text = System.DateTime.Now.ToShortDateString();
                        listView1.Items.Add(item_);
                        // The loop stops right after the row is re-added, so enumeration does not
                        // continue over the changed collection.
                        break;
                    }
                }

            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Encountered issues when tried to open " + path + ". Error: OpenWith # 0712080833, " + ex.Message);
            }


        }

        private void openWithToolStripMenuItem_Click(object sender, EventArgs e)
        {

            // Exactly one selected row is required, because the chooser takes a single path.
            if (listView1.SelectedItems.Count != 1)
            {
                MessageBox.Show("Please select only one Item for the \"open with\" operation");
                return;
            }

            OpenFileWith(listView1.SelectedItems[0].Tag.ToString());

        }




        private void deleteToolStripMenuItem_Click(object sender, EventArgs e)
        {

        }


        public bool Contains(String path)

        {
            // The key is lower-cased, matching how processData stores entries.
            return thumbList.Items.ContainsKey(path.ToLower());
        }



        public bool Add(String path)
        {
            // No name or time is passed, so the entry keeps the values thumbList.Add gives it.
            return processData(path, null, null, false);
        }

        public bool Add(String path, String name, DateTime recent)
        {
            // Only the date part of recent is kept by the DateTime overload of processData.
            return processData(path, name, recent,true);

        }

        public bool Add(String[] path, String[] name, DateTime[] recent)
        {
            // The arrays go through the length checks of the batch processData.
            return processData(path, name, recent,true);
        }


        public void Clear()
        {
            // Rows and entries are cleared together so neither store keeps items the other has
            // lost.
            listView1.Items.Clear();
            thumbList.Items.Clear();
        }

        public bool Show(String path)
        {
            // These Show overloads build rows through processData just as the Add overloads do;
            // none of them displays the form.
            return processData(path, null, null, false);
        }

        public bool Show(String path, String name, DateTime recent)
        {
            return processData(path, name, recent, false);

        }

        public bool Show(String[] path, String[] name, DateTime[] recent)
        {
            return processData(path, name, recent, false);
        }

        private void openToolStripMenuItem_Click_1(object sender, EventArgs e)
        {
            
            // Handler of the Open menu item and Ctrl+O; it repeats the checks of
            // openToolStripMenuItem_Click.
            if (listView1.SelectedItems.Count <= 0)
            {
                return;
            }
           System.Collections.ArrayList processedList = new System.Collections.ArrayList();


           if (listView1.SelectedItems.Count < 1)
           {
               return;
           }
           if (listView1.SelectedItems.Count > 11)
           {
               DialogResult answer = MessageBox.Show("You try to open more than 10 items. Are you sure?", "Open Confirmation", MessageBoxButtons.YesNo);


               if (answer == DialogResult.No)
                   return;

           }

           foreach (ListViewItem item_ in listView1.SelectedItems)
           {
               String filenam = null;
               try
               {

                   if (item_.Tag == null) continue;
                   if (item_.Tag.ToString() == "") continue;


                   filenam = item_.Tag.ToString().ToLower();
                   if (!Path.IsPathRooted(filenam))
                   {

                       if (thumbList.Items.ContainsKey(filenam))
                       {
                           ThumbNailTypes type = thumbList.Items[filenam].type;

                           if (type == ThumbNailTypes.web)
                           {


                           }
                           else
                           {
                               continue;
                           }
                       }

                   }
                   else if (!File.Exists(filenam) && !Directory.Exists(filenam)) continue;//Neither File nor directory nor???

                   System.Diagnostics.Process.Start("explorer.exe", filenam);

                   if (thumbList.Items.ContainsKey(filenam))
                   {
                       thumbList.Items[filenam].RecentTime = DateTime.Now.ToShortDateString();
                   }
                   processedList.Add(filenam);

               }
               catch (System.Exception ex)
               {
                   MessageBox.Show("Encountered Issuse when try to open " + filenam + ".Error:" + ex.Message);
               }
           }

           try
           {
               listView1.BeginUpdate();
               foreach (String u in processedList)
               {
                   foreach (ListViewItem _item_ in listView1.Items)
                   {
                       if (_item_.Tag.ToString().ToLower() == u.ToLower())
                       {
                           // The matching row is removed, given today's date in the Accessed
                           // column and added back, then the inner loop stops at once.
                           listView1.Items.Remove(_item_);
                           _item_.SubItems[1].Text = DateTime.Now.ToShortDateString();
                           listView1.Items.Add(_item_);
                           break;
                       }

                   }
               }
           }
           catch
           {

           }
           finally
           {
               listView1.EndUpdate();
           }
        }

        private void openWithToolStripMenuItem_Click_1(object sender, EventArgs e)
        {
            // Handler of the "Open with" menu item; it requires exactly one selected row.
            if (listView1.SelectedItems.Count != 1)
            {
                MessageBox.Show("Please select only one Item for the \"open with\" operation");
                return;
            }

            OpenFileWith(listView1.SelectedItems[0].Tag.ToString());
        }


        private void copyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            
            // Copies to the clipboard only, with the same grouping as the drag: "http" Tags are
            // web addresses, other rooted Tags are local items.
            if (listView1.SelectedItems.Count <= 0)
            {
                return;
            }
            // copy selected files to clipboard
            ArrayList localfiletoCopy = new ArrayList();
            ArrayList websitetoCopy = new ArrayList();
            foreach (ListViewItem item in listView1.SelectedItems)
            {
                try
                {
                    if (item.Tag.ToString().ToLower().StartsWith("http"))
                    {
                        websitetoCopy.Add(item.Tag.ToString());
                    }
                    else if (System.IO.Path.IsPathRooted(item.Tag.ToString()))
                    {
                        localfiletoCopy.Add(item.Tag);
                    }
                }
                catch 
                {
                    MessageBox.Show("Unable to place " + item.Tag + " in the clipboard");
                }
            }/* finish of each list view item */



            DataObject d = new DataObject();
            String filenam = null;
            string html = null;
            #region places files into a file drop list
            // Local items win: if any rooted path is selected, only the file drop list goes to the
            // clipboard and selected web addresses are left out.
            if (localfiletoCopy.Count > 0)
            {
                String[] files = new String[localfiletoCopy.Count];
                for (int x = 0; x < localfiletoCopy.Count; x++)
                {
                    files[x] = (String)localfiletoCopy[x];
                }
                try
                {
                    d.SetData(DataFormats.FileDrop, files);

                    Clipboard.SetDataObject(d);
                }
                catch
                {
                    MessageBox.Show("Encountered an issue when trying to copy " + filenam + " to the Clipboard");
                }
            }
            else if (websitetoCopy.Count > 0)
            {
                html = "<html><meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\" /> <body>";
                try
                {
                    foreach (String item in websitetoCopy)
                    {
                        // Each address becomes an anchor whose text is the address itself,
                        // followed by a line break element.
                        html += "<a href=\"" + item + "\">" + item + "</a> <br/>";
                    }
                    html += "</body></html>";
                    d.SetData(DataFormats.Html, clipboardHtml(html));


                    Clipboard.SetDataObject(d);
                }
                catch
                {
                    MessageBox.Show("Encountered an issue when trying to copy " + html + " to the Clipboard");
                }

            }
            #endregion
        }



        /// <summary>
        /// Clipboard HTML: a header with the byte offsets of the markup, then the markup.
        /// </summary>
        private static string clipboardHtml(string html)
        {
            // Each offset is written as ten digits, so the header is 105 characters whatever the
            // values are; formatting it with zeros therefore gives the real start offset.
            string header = "Version:0.9\r\nStartHTML:{0:D10}\r\nEndHTML:{1:D10}\r\nStartFragment:{0:D10}\r\nEndFragment:{1:D10}\r\n";
            int start = string.Format(header, 0, 0).Length;
            // StartHTML and StartFragment equal the header length, and EndHTML and EndFragment add
            // the UTF-8 byte count of the markup. Example: 200 bytes of markup give a start of 105
            // and an end of 305.
            return string.Format(header, start, start + Encoding.UTF8.GetByteCount(html)) + html;
        }

        /*
         *  Paste from clipboard
         */
        private void pasteToolStripMenuItem_Click_1(object sender, EventArgs e)
        {
            // An empty clipboard ends the paste at once.
            IDataObject d = Clipboard.GetDataObject();
            if (d == null)
            {
               return;
            }
            // Formats are tried in the order Html, FileDrop, Text, UnicodeText, and only the first
            // one present is used.
            if (d.GetDataPresent(DataFormats.Html, true))
            {
                XmlDocument xm = new XmlDocument();
                // With XmlResolver set to null the parser resolves no external resources while
                // loading the pasted markup.
                xm.XmlResolver = null;
                String tempstore =  d.GetData(DataFormats.Html, true).ToString();


                try
                {


                    // The markup after the clipboard header must be well-formed XML with an <html>
                    // root. Otherwise the paste is dropped silently in the catch.
                    xm.LoadXml(tempstore.Substring(Math.Max(0, tempstore.IndexOf("<html", StringComparison.OrdinalIgnoreCase))));
                    // Only the first html element is read, and its body must be a direct child;
                    // without one the paste ends silently.
                    XmlNodeList xnList = xm.GetElementsByTagName("html");

                    XmlNodeList xnLbody = xnList[0].ChildNodes;

                XmlNode xnodebody = null;
                if (xnLbody.Count == 0)
                {
                    return;
                }
                else
                {

                    foreach (XmlNode item in xnLbody)
                    {
                        if (item.Name.ToLower() == "body")
                        {
                            xnodebody = item;
                            break;
                        }


                    }
                    if (xnodebody == null)
                    {
                        return;

                    }
                }


                // Every anchor anywhere inside the body counts, in document order.
                XmlNodeList xnL = ((XmlElement)xnodebody).GetElementsByTagName("a");


                if (xnL.Count == 0)
                {
                    return;
                }
                String[] tags = new String[xnL.Count];

                for (int x = 0; x < xnL.Count; x++)
                {
                    String temp = ((XmlElement)xnL[x]).GetAttribute("href");
                    // An anchor with a missing or empty href becomes an empty string, which
                    // processData rejects.
                    if (temp != "" && temp != null)
                    {
                        tags[x] = temp;
                    }
                    else
                    {
                        tags[x] = "";
                    }


                }

                d.SetData(DataFormats.Text, tags);

                // The collected addresses go through the same batch path as dropped text.
                processData(tags, true);
 

                }
                catch (System.Exception ex)
                {
                  String x_ = ex.Message;
                }
       
            }
            else if (d.GetDataPresent(DataFormats.FileDrop, true))
            {

                //if copied file is from computer
                String[] flist = (String[])d.GetData(DataFormats.FileDrop);
                // Copied files arrive as full paths and are added as a batch.
                processData(flist, true);
                
            }

            else if (d.GetDataPresent(DataFormats.Text))
            {
                String tempstore = d.GetData(DataFormats.Text).ToString();

                // Text starting with "from" in any case is ignored.
                if (tempstore.ToLower().StartsWith("from"))
                {
                    return;
                }

                else if (tempstore.ToLower().IndexOf("belretra.exe") > 0 && tempstore.ToLower().IndexOf("noteid=") > 0)
                {
                    // Text matching the note-record markers becomes a shortcut in the notes folder
                    // through processBelreTras.
                    processBelreTras(tempstore);
                }
                else
                {


                    processTextDrop(d);
                }

            }
            else if (d.GetDataPresent(DataFormats.UnicodeText))
            {
                String tempstore = d.GetData(DataFormats.UnicodeText).ToString();

                if (tempstore.ToLower().IndexOf("belretra.exe") > 0 && tempstore.ToLower().IndexOf("noteid=") > 0)
                {
                    processBelreTras(tempstore);
                }
                else
                {
                    processUnicodeTextDrop(d);
                }

            }

        }

        private void fromRALVAVANToolStripMenuItem_Click_1(object sender, EventArgs e)
        {
            ArrayList aText = new ArrayList();
            // Handler of "from this list" and the Delete key: it removes selected rows and their
            // entries but never touches files on disk.
            if (listView1.SelectedItems.Count <= 0)
            {
                return;
            }
            foreach (ListViewItem item_ in listView1.SelectedItems)
            {

                // The entry is removed only when its lower-cased Tag is a thumbList key.
                listView1.Items.Remove(item_);

                if (thumbList.Items.ContainsKey(item_.Tag.ToString().ToLower()))
                {
                    thumbList.Items.Remove(item_.Tag.ToString().ToLower());
                    aText.Add(item_.Tag.ToString());
                }
            }

            

        }

        private void originalsToolStripMenuItem_Click_1(object sender, EventArgs e)
        {
            
            if (listView1.SelectedItems.Count < 0)
            {
                return;
            }
            String fileList = null;
            String fileRealPath;
            foreach (ListViewItem item_ in listView1.SelectedItems)
            {
                try
                {
                    if (item_.Tag == null) continue;
                    fileRealPath = item_.Tag.ToString();
                    if (fileRealPath == null || fileRealPath == "") continue;
                    if (!Path.IsPathRooted(fileRealPath)) continue;
                    if (File.Exists(fileRealPath) || Directory.Exists(fileRealPath))
                    {
                        // Each existing rooted path is followed by a NUL character. Example: two
                        // files give "c:\a.txt\0c:\b.txt\0"; if none qualifies, fileList stays
                        // null and is still passed on.
                        fileList += fileRealPath + "\0";

                    }

                }
                catch
                {

                }
                
            }




            try
            {



                // A failure reported by Shell_Util.Shell_Util.RecycleFiles only shows a message;
                // the rows are removed from the list afterwards either way.
                Shell_Util.Shell_Util.RecycleFiles(fileList);

            }
            catch
            {
                MessageBox.Show("RALVAVAN encountered issues for deleteing some of the following files: \"" + fileList + "\". It may be in used.");

            }

            // anyway, erase from bookmark
            fromRALVAVANToolStripMenuItem_Click(sender, e);
        }

        private void openTheContainningFolderToolStripMenuItem_Click_1(object sender, EventArgs e)
        {

            
            if (listView1.SelectedItems.Count < 1)
            {
                return;
            }
            // Confirmation is asked here when six or more rows are selected.
            if (listView1.SelectedItems.Count > 5)
            {
                DialogResult answer = MessageBox.Show("You try to find more than 5 forders. Are you sure?", "Open Confirmation", MessageBoxButtons.YesNo);


                if (answer == DialogResult.No)
                    return;

            }
            // The item's color is reset to black, undoing the gray that contextMenuStrip1_Opening
            // sets when nothing is selected.
            openTheContainningFolderToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
            foreach (ListViewItem item_ in listView1.SelectedItems)
            {
                String filenam = null;

                try
                {

                    System.Diagnostics.Process prs = new System.Diagnostics.Process();

                    if (item_.Tag == null) continue;
                    if (item_.Tag.ToString() == "") continue;


                    filenam = item_.Tag.ToString().ToLower();
                    if (!Path.IsPathRooted(filenam))
                    {

                        if (thumbList.Items.ContainsKey(filenam))
                        {
                            ThumbNailTypes type = thumbList.Items[filenam].type;
                            if (type == ThumbNailTypes.web)
                            {

                            }
                            else
                            {
                                continue;
                            }
                        }

                    }
                    else if (!System.IO.File.Exists(filenam) && !Directory.Exists(filenam)) continue;//Neither File nor directory nor???


                    // Each selected item opens its own Explorer window with that item highlighted.
                    prs.StartInfo = new System.Diagnostics.ProcessStartInfo("explorer.exe", @"/select,""" + filenam.Replace("\"", "") + "\"");
                    prs.StartInfo.UseShellExecute = true;
                    prs.StartInfo.Verb = "open";
                    prs.StartInfo.CreateNoWindow = false;
                    prs.Start();

                }
                catch (System.Exception ex)
                {
                    MessageBox.Show("Encountered Issuse when try to open " + filenam + ".Error:" + ex.Message);
                }
            }
        }

       

        
        protected void ParseEmail(string path)
        {
         }

        private void contextMenuStrip1_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // These checks only change ForeColor; the menu items stay enabled and clickable
            // whatever the selection.
            if (listView1.SelectedItems.Count != 1)
            {
               
                openTheContainingMagicFoldersToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
                openWithToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
            }
            else
            {

                openTheContainingMagicFoldersToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
                openWithToolStripMenuItem.ForeColor = System.Drawing.Color.Black;

            }

            // With no row selected, every selection-based item is grayed; with at least one, they
            // are drawn black again.
            if (listView1.SelectedItems.Count < 1)
            {
                deleteToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
                openToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
                copyToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
                fromRALVAVANToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
                openTheContainningFolderToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
                originalsToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
                cutToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;

            }
            else
            {
                deleteToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
                originalsToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
                openTheContainningFolderToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
                fromRALVAVANToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
                cutToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
                copyToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
                openToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
            }
            // Paste is grayed only when the clipboard holds no data object at all, not when its
            // formats are unsupported.
            if (Clipboard.GetDataObject() == null)
            {
                pasteToolStripMenuItem.ForeColor = System.Drawing.Color.Gray;
                return;
            }

            pasteToolStripMenuItem.ForeColor = System.Drawing.Color.Black;

        }

        private void openTheContainingMagicFoldersToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (listView1.SelectedItems.Count != 1)
            {

                return;
            }
            // The click only recolors the menu item, which the designer code also hides.
            openTheContainingMagicFoldersToolStripMenuItem.ForeColor = System.Drawing.Color.Black;

        }

        private void listView1_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        private void cutToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (listView1.SelectedItems.Count <= 0)
            {
                return;
            }

            // Cut is copy followed by removal from the list: the data reaches the clipboard first,
            // then the rows and entries are dropped, while files on disk stay.
            copyToolStripMenuItem_Click(sender, e);
            fromRALVAVANToolStripMenuItem_Click_1(sender, e);// remove selected stuffs
        }

        private void deleteToolStripMenuItem_Click_1(object sender, EventArgs e)
        {
           
        }

        private void ThumbNailControl_2_Load(object sender, EventArgs e)
        {
        }


        #region Dispose
        protected override void Dispose(bool disposing)
        {
            // The components container owns the image lists, tooltip and context menu created in
            // InitializeComponent, so disposing it releases them with the form.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion




        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// 
        /// Inits the layout.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ThumbNailControl_2_SpawnOff));
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.openToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.openWithToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.cutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.copyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.pasteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.fromRALVAVANToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.originalsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.openTheContainningFolderToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.openTheContainingMagicFoldersToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.imageList2 = new System.Windows.Forms.ImageList(this.components);
            this.imageList3 = new System.Windows.Forms.ImageList(this.components);
            this.listView1 = new System.Windows.Forms.ListView();
            this.contextMenuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // contextMenuStrip1
            // 
            this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.openToolStripMenuItem,
            this.openWithToolStripMenuItem,
            this.toolStripSeparator1,
            this.cutToolStripMenuItem,
            this.copyToolStripMenuItem,
            this.pasteToolStripMenuItem,
            this.deleteToolStripMenuItem,
            this.toolStripSeparator2,
            this.openTheContainningFolderToolStripMenuItem,
            this.openTheContainingMagicFoldersToolStripMenuItem});
            this.contextMenuStrip1.Name = "contextMenuStrip1";
            this.contextMenuStrip1.Size = new System.Drawing.Size(249, 192);
            this.contextMenuStrip1.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenuStrip1_Opening);
            // 
            // openToolStripMenuItem
            // 
            this.openToolStripMenuItem.Name = "openToolStripMenuItem";
            this.openToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.O)));
            this.openToolStripMenuItem.Size = new System.Drawing.Size(248, 22);
            this.openToolStripMenuItem.Text = "Open";
            this.openToolStripMenuItem.Click += new System.EventHandler(this.openToolStripMenuItem_Click_1);
            // 
            // openWithToolStripMenuItem
            // 
            this.openWithToolStripMenuItem.Name = "openWithToolStripMenuItem";
            this.openWithToolStripMenuItem.Size = new System.Drawing.Size(248, 22);
            this.openWithToolStripMenuItem.Text = "Open with";
            this.openWithToolStripMenuItem.Click += new System.EventHandler(this.openWithToolStripMenuItem_Click_1);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(245, 6);
            // 
            // cutToolStripMenuItem
            // 
            this.cutToolStripMenuItem.Name = "cutToolStripMenuItem";
            this.cutToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.X)));
            this.cutToolStripMenuItem.Size = new System.Drawing.Size(248, 22);
            this.cutToolStripMenuItem.Text = "Cut";
            this.cutToolStripMenuItem.Click += new System.EventHandler(this.cutToolStripMenuItem_Click);
            // 
            // copyToolStripMenuItem
            // 
            this.copyToolStripMenuItem.Name = "copyToolStripMenuItem";
            this.copyToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.C)));
            this.copyToolStripMenuItem.Size = new System.Drawing.Size(248, 22);
            this.copyToolStripMenuItem.Text = "Copy";
            this.copyToolStripMenuItem.Click += new System.EventHandler(this.copyToolStripMenuItem_Click);
            // 
            // pasteToolStripMenuItem
            // 
            this.pasteToolStripMenuItem.Name = "pasteToolStripMenuItem";
            this.pasteToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.V)));
            this.pasteToolStripMenuItem.Size = new System.Drawing.Size(248, 22);
            this.pasteToolStripMenuItem.Text = "Paste";
            this.pasteToolStripMenuItem.Click += new System.EventHandler(this.pasteToolStripMenuItem_Click_1);
            // 
            // deleteToolStripMenuItem
            // 
            this.deleteToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.fromRALVAVANToolStripMenuItem,
            this.originalsToolStripMenuItem});
            this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
            this.deleteToolStripMenuItem.Size = new System.Drawing.Size(248, 22);
            this.deleteToolStripMenuItem.Text = "Delete";
            this.deleteToolStripMenuItem.Click += new System.EventHandler(this.deleteToolStripMenuItem_Click_1);
            // 
            // fromRALVAVANToolStripMenuItem
            // 
            this.fromRALVAVANToolStripMenuItem.Name = "fromRALVAVANToolStripMenuItem";
            this.fromRALVAVANToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Delete;
            this.fromRALVAVANToolStripMenuItem.Size = new System.Drawing.Size(244, 22);
            this.fromRALVAVANToolStripMenuItem.Text = "from this list";
            this.fromRALVAVANToolStripMenuItem.Click += new System.EventHandler(this.fromRALVAVANToolStripMenuItem_Click_1);
            // 
            // originalsToolStripMenuItem
            // 
            this.originalsToolStripMenuItem.Name = "originalsToolStripMenuItem";
            this.originalsToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)(((((System.Windows.Forms.Keys.RButton | System.Windows.Forms.Keys.MButton)
                        | System.Windows.Forms.Keys.Back)
                        | System.Windows.Forms.Keys.Space)
                        | System.Windows.Forms.Keys.Control)));
            this.originalsToolStripMenuItem.Size = new System.Drawing.Size(244, 22);
            this.originalsToolStripMenuItem.Text = "the the Windows originals";
            this.originalsToolStripMenuItem.Click += new System.EventHandler(this.originalsToolStripMenuItem_Click_1);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(245, 6);
            // 
            // openTheContainningFolderToolStripMenuItem
            // 
            this.openTheContainningFolderToolStripMenuItem.Name = "openTheContainningFolderToolStripMenuItem";
            this.openTheContainningFolderToolStripMenuItem.Size = new System.Drawing.Size(248, 22);
            this.openTheContainningFolderToolStripMenuItem.Text = "Open the containing Windows folder";
            this.openTheContainningFolderToolStripMenuItem.Click += new System.EventHandler(this.openTheContainningFolderToolStripMenuItem_Click_1);
            // 
            // openTheContainingMagicFoldersToolStripMenuItem
            // 
            this.openTheContainingMagicFoldersToolStripMenuItem.Name = "openTheContainingMagicFoldersToolStripMenuItem";
            this.openTheContainingMagicFoldersToolStripMenuItem.Size = new System.Drawing.Size(248, 22);
            this.openTheContainingMagicFoldersToolStripMenuItem.Text = "Show the containing  Magic Folders";
            this.openTheContainingMagicFoldersToolStripMenuItem.Visible = false;
            this.openTheContainingMagicFoldersToolStripMenuItem.Click += new System.EventHandler(this.openTheContainingMagicFoldersToolStripMenuItem_Click);
            // 
            // imageList2
            // 
            this.imageList2.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageList2.ImageSize = new System.Drawing.Size(16, 16);
            this.imageList2.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // imageList3
            // 
            this.imageList3.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList3.ImageStream")));
            this.imageList3.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList3.Images.SetKeyName(0, "files_tab.gif");
            this.imageList3.Images.SetKeyName(1, "files_tab_g.gif");
            this.imageList3.Images.SetKeyName(2, "web_tab.gif");
            this.imageList3.Images.SetKeyName(3, "web_tab_g.gif");
            this.imageList3.Images.SetKeyName(4, "etc_tab2.gif");
            this.imageList3.Images.SetKeyName(5, "etc_tab_g2.gif");
            // 
            // listView1
            // 
            this.listView1.AllowColumnReorder = true;
            this.listView1.AllowDrop = true;
            this.listView1.BackColor = System.Drawing.Color.White;
            this.listView1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.listView1.ContextMenuStrip = this.contextMenuStrip1;
            this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView1.FullRowSelect = true;
            this.listView1.LargeImageList = this.imageList2;
            this.listView1.Location = new System.Drawing.Point(0, 0);
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(776, 504);
            this.listView1.SmallImageList = this.imageList1;
            this.listView1.TabIndex = 1;
            this.listView1.TabStop = false;
            this.listView1.UseCompatibleStateImageBehavior = false;
            this.listView1.View = System.Windows.Forms.View.Details;
            this.listView1.SelectedIndexChanged += new System.EventHandler(this.listView1_SelectedIndexChanged);
            // 
            // ThumbNailControl_2_SpawnOff
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(776, 504);
            this.Controls.Add(this.listView1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "ThumbNailControl_2_SpawnOff";
            this.Text = "RALVAVAN Portfolio";
            this.Load += new System.EventHandler(this.ThumbNailControl_2_Load);
            this.contextMenuStrip1.ResumeLayout(false);
            this.ResumeLayout(false);

        }




        #endregion

    }// end of class
}// end of program
