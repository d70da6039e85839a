namespace Bentley.EC.ReportingServices.UI
    {
    /// <summary>
    /// Singleton class to handle clipboard operations between ECReport[Category]s and AUI.
    /// 
    /// To copy it must have the identifier of the object, as well as the object full name. Similarly for moves.
    /// </summary>
    internal class ClipboardManager
        {
        private object m_clipboardCut;
        private object m_clipboardCopy;

        static ClipboardManager m_instance;
        
        /// <summary>
        /// Accessor methods for cut and copy clipboards.
        /// </summary>
        internal object ClipboardCut
            {
            set
                {
                // Clearing the copy here keeps cut and copy mutually exclusive.
                m_clipboardCut = value;
                m_clipboardCopy = null;
                }
            get
                {
                return m_clipboardCut;
                }
            }

        /// <summary>
        /// Accessor methods for cut and copy clipboards.
        /// </summary>
        internal object ClipboardCopy
            {
            set
                {
                // Clearing the cut here keeps a later Paste from also moving the object.
                m_clipboardCopy = value;
                m_clipboardCut = null;
                }
            get
                {
                return m_clipboardCopy;
                }
            }

        /// <summary>
        /// Singleton instance call.
        /// </summary>
        internal static ClipboardManager Instance
            {
            get
                {
                // Created on first access; every caller shares this one instance.
                if (m_instance == null)
                    {
                    m_instance = new ClipboardManager();
                    }
                return m_instance;
                }
            }

        /// <summary>
        /// Clears the clipboard of its contents.
        /// </summary>
        internal void ClearClipboard()
            {
            // After this, IsClipboardEmpty returns true.
            m_clipboardCopy = null;
            m_clipboardCut = null;
            }

        /// <summary>
        /// Determines whether or not the clipboard is empty.
        /// </summary>
        /// <returns>true if currentClipboard is empty</returns>
        internal bool IsClipboardEmpty()
            {
            if (m_clipboardCopy == null && m_clipboardCut == null)
                {
                return true;
                }
            return false;
            }
        }
    }
