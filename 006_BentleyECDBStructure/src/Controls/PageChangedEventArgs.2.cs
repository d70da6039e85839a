/*
 * Carries a page number from whoever raises a page-change event to its handlers; the value is set
 * once at construction and cannot change.
 */
using System;
namespace Bentley.EC.DBStructure.Controls
{
    [CLSCompliant(false)]
    public class PageChangedEventArgs : EventArgs
        {
        #region Private Variables
        Int32 m_pageNum;            
        #endregion

        #region Constructor

		/// <summary>
		/// Explicit constructor for the PageChangedEventArgs
		/// </summary>
        public PageChangedEventArgs(Int32 pageNumber)
            {
			m_pageNum = pageNumber;
			}

        #endregion

		/// <summary>
		/// Returns the constructor argument unchanged; there is no range check, so zero or negative
		/// values pass through.
		/// </summary>
		public Int32 PageNumber()
			{
			return m_pageNum;
			}

        }


}
