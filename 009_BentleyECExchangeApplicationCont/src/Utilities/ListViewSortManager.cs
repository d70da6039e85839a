using System;
using System.Collections;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Utilities
    {
    /// <summary>Compares two list view items by the text of one column.</summary>
    public class ListViewTextSort : IComparer
        {
        private readonly int m_column;
        private readonly bool m_ascending;

        public ListViewTextSort (int column, bool ascending)
            {
            m_column = column;
            m_ascending = ascending;
            }

        public int Compare (object x, object y)
            {
            int result = String.Compare (Text ((ListViewItem)x), Text ((ListViewItem)y), StringComparison.CurrentCultureIgnoreCase);
            return m_ascending ? result : -result;
            }

        private string Text (ListViewItem item)
            {
            return m_column < item.SubItems.Count ? item.SubItems[m_column].Text : String.Empty;
            }
        }

    /// <summary>
    /// Sorts a list view by the clicked column, with one sorter type (constructed with the column
    /// and the direction) for each column; a second click on the column reverses the order.
    /// </summary>
    public class ListViewSortManager
        {
        private readonly ListView m_listView;
        private readonly Type[] m_comparers;
        private int m_column;
        private SortOrder m_order;

        public ListViewSortManager (ListView listView, Type[] comparers, int column, SortOrder order)
            {
            m_listView = listView;
            m_comparers = comparers;
            m_listView.ColumnClick += OnColumnClick;
            Sort (column, order);
            }

        public void Sort (int column, SortOrder order)
            {
            m_column = column;
            m_order = order;
            if (column < 0 || column >= m_comparers.Length || order == SortOrder.None)
                {
                m_listView.ListViewItemSorter = null;
                return;
                }
            m_listView.ListViewItemSorter = (IComparer)Activator.CreateInstance (m_comparers[column], column, order == SortOrder.Ascending);
            }

        private void OnColumnClick (object sender, ColumnClickEventArgs e)
            {
            SortOrder order = (e.Column == m_column && m_order == SortOrder.Ascending) ? SortOrder.Descending : SortOrder.Ascending;
            Sort (e.Column, order);
            }
        }
    }
