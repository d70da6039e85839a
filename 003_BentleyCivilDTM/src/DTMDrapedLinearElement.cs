/*
 * Presents a native draped-line pointer as a sequence of draped points; both enumeration paths end
 * in the generic GetEnumerator, which builds a DTMDrapedLinearElementPointEnumerator over the
 * stored pointer.
 */
using System.Collections;
using System.Collections.Generic;
using Bentley.Geometry;
using System.ComponentModel;

namespace Bentley.Civil.DTM
 {
    public class DTMDrapedLinearElement : IEnumerable<DTMDrapedLinearElementPoint>
     {
        unsafe virtual internal IEnumerator GetEnumeratorInternal()
         {
            return GetEnumerator();
        }

        /// <summary>
        /// The non-generic interface call goes through the virtual GetEnumeratorInternal, so
        /// overriding either virtual method changes what a plain IEnumerable foreach sees.
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator()
         {
            return GetEnumeratorInternal();
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        unsafe public IBcDTMDrapedLine* ExternalHandle
         {
            get { return m_dtmDrapedLine; }
        }

        unsafe private IBcDTMDrapedLine* m_dtmDrapedLine;

        unsafe virtual public IEnumerator<DTMDrapedLinearElementPoint> GetEnumerator()
         {
            return new DTMDrapedLinearElementPointEnumerator (m_dtmDrapedLine);
        }
    }
}
