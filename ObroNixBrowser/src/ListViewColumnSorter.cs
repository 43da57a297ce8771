using System;
using System.Collections;
using System.Windows.Forms;

namespace RALVAVAN.ColumnSorter.WebBrowser
{
    /// <summary>
    /// Compares two ListView rows by the text of one column: as dates when both cells are dates,
    /// as numbers when both start with a number (e.g. "12 KB"), otherwise as text ignoring case.
    /// </summary>
    public class ListViewColumnSorter : IComparer
    {
        private int ColumnToSort = 0;
        private SortOrder OrderOfSort = SortOrder.None;
        private CaseInsensitiveComparer ObjectCompare = new CaseInsensitiveComparer();

        public int Compare(object x, object y)
        {
            ListViewItem itemX = (ListViewItem)x;
            ListViewItem itemY = (ListViewItem)y;
            string textX = ColumnToSort < itemX.SubItems.Count ? itemX.SubItems[ColumnToSort].Text : "";
            string textY = ColumnToSort < itemY.SubItems.Count ? itemY.SubItems[ColumnToSort].Text : "";

            int compareResult;
            DateTime dateX, dateY;
            double numberX, numberY;
            if (DateTime.TryParse(textX, out dateX) && DateTime.TryParse(textY, out dateY))
            {
                compareResult = DateTime.Compare(dateX, dateY);
            }
            else if (double.TryParse(textX.Split(' ')[0], out numberX) && double.TryParse(textY.Split(' ')[0], out numberY))
            {
                compareResult = numberX.CompareTo(numberY);
            }
            else
            {
                compareResult = ObjectCompare.Compare(textX, textY);
            }

            if (OrderOfSort == SortOrder.Ascending)
            {
                return compareResult;
            }
            else if (OrderOfSort == SortOrder.Descending)
            {
                return -compareResult;
            }
            return 0;
        }

        /// <summary>
        /// The column to sort by.
        /// </summary>
        public int SortColumn
        {
            set { ColumnToSort = value; }
            get { return ColumnToSort; }
        }

        /// <summary>
        /// Ascending, Descending, or None (no sorting).
        /// </summary>
        public SortOrder Order
        {
            set { OrderOfSort = value; }
            get { return OrderOfSort; }
        }
    }
}
