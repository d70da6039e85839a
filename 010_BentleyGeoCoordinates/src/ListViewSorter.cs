/*
 * Sorts a WinForms ListView by whichever column header is clicked. The constructor hooks
 * ColumnClick, which runs Sort(int); that picks an order and calls Sort(int, SortOrder), which
 * updates the shared column and order fields and installs this object as the list's sorter.
 * Compare then reads both fields for every pair of items.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using System.Globalization;

namespace Bentley.GeoCoordinates
{
	public partial class ListViewSorter: IComparer
	{
		public ListViewSorter(ListView list)
		{
			// Minus one matches no real column, so the first click always starts ascending.
			m_column = -1;
			m_sortOrder = SortOrder.None;
			m_list = list;
			list.ColumnClick += new ColumnClickEventHandler(ColumnClick);
		} 

		public int Column 
		{
			get
			{
				return m_column;
			}
		} 

		public SortOrder SortOrder 
		{
			get
			{
				return m_sortOrder;
			}
		} 

        public virtual int Compare(object lhs, object rhs)
		{
			ListViewItem item1 = lhs as ListViewItem;
			
			if (null == item1)
				return 0;

			ListViewItem item2 = rhs as ListViewItem;

			if (null == item2)
				return 0;

			ListViewItem.ListViewSubItemCollection subItems1 = item1.SubItems;
			ListViewItem.ListViewSubItemCollection subItems2 = item2.SubItems;

			int col = m_column;
			string text1 = subItems1.Count > col ? subItems1[col].Text : string.Empty;
			string text2 = subItems2.Count > col ? subItems2[col].Text : string.Empty;
	
			int result;

			// When either text is empty, an ordinal comparison puts empty text first in ascending
			// order.
			if (0 != text1.Length && 0 != text2.Length)
			{	
				// Column 4 parses as integers allowing group separators, so "1,200" against "300"
				// gives 900 and sorts after.
				if (m_column == 4) // numeric
				{
					result = Int32.Parse(text1, NumberStyles.Number) - Int32.Parse(text2, NumberStyles.Number);
				}
				else
				{
					result = string.Compare(text1, text2, true);
				}
			}
			else
			{
				result = text1.CompareTo(text2);
			}
			
			// Descending and None both negate the result.
			return (SortOrder.Ascending == m_sortOrder) ? result : -result;
		}

		public void Sort(int column, SortOrder order) 
		{
			int prevcolumn = m_column;

			if (column != prevcolumn)
			{
				ShowHeaderIcon(prevcolumn, SortOrder.None);

				m_column = column;
			}

			ShowHeaderIcon(m_column, order);

			m_sortOrder = order;

			if (SortOrder.None != order)
			{
				// Assigning ListViewItemSorter sorts the list itself, so Sort() is only needed
				// when a sorter is already set.
				if (null == m_list.ListViewItemSorter)
				{
					m_list.ListViewItemSorter = this;
				}
				else
				{
					m_list.Sort();
				}
			}
			else
			{
				m_list.ListViewItemSorter = null;
			}
		}   

		public void Sort(int column) 
		{       
			SortOrder order = SortOrder.Ascending;

			// Clicking the current column again flips Ascending to Descending and anything else to
			// Ascending.
			if (column == m_column)
			{	
				SortOrder current = m_sortOrder;

				if (current == SortOrder.Ascending)
				{
					order = SortOrder.Descending;
				}
				else
				{
					order = SortOrder.Ascending;
				}
			}
			Sort(column, order);
		}
		
		private void ColumnClick(object sender, ColumnClickEventArgs e)
		{
			Sort(e.Column);
		}
		
		int m_column;

		SortOrder m_sortOrder;

		ListView m_list;
	}
}
