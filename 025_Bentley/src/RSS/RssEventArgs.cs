/*
 * Carries a list of RSS items as event data; the constructor stores the list reference it is
 * given, and ItemList returns that same list.
 */
using System;
using System.Collections.Generic;

namespace Bentley.RSS
{
    public class RSSEventArgs : EventArgs
    {
        private List<RSSItem> m_itemList;
        public RSSEventArgs(List<RSSItem> itemList)
        {
            m_itemList = itemList;
        }
        public List<RSSItem> ItemList
        {
            get
            {
                return m_itemList;
            }
        }
    }
}
