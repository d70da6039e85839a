using System;
namespace Bentley.EC.DBStructure.Controls
{
	/// <summary>
    /// Summary description for ToolbarEventArgs.
	/// </summary>
    public class ChangeToolbarButtonsStateEventArgs : EventArgs
        {
        #region Private Variables
        /// <summary>
        /// Despite the method name GetPageNum, this value comes in through the constructor
        /// parameter named count.
        /// </summary>
        Int32 m_count;            
        #endregion

        #region Constructor

        /// <summary>
        /// Explicit constructor for the ChangeToolbarButtonsStateEventArgs
        /// </summary>
        public ChangeToolbarButtonsStateEventArgs(Int32 count)
            {
			m_count = count;
			}

        #endregion
        #region Public GetPageNum functions   
		/// <summary>
		/// Returns the count passed to the constructor unchanged.
		/// </summary>
		public Int32 GetPageNum()
			{
			return m_count;
			}

        #endregion
		}


}
