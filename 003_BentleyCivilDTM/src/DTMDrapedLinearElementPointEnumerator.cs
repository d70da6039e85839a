using System;
using System.Collections;
using System.Collections.Generic;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Enumerates the points of a draped line. The terrain engine here drapes no lines, so a
    /// DTMDrapedLinearElement never holds a native line and the enumeration is empty.
    /// </summary>
    internal class DTMDrapedLinearElementPointEnumerator : IEnumerator<DTMDrapedLinearElementPoint>
    {
        unsafe internal DTMDrapedLinearElementPointEnumerator(IBcDTMDrapedLine* drapedLine)
        {
        }

        public DTMDrapedLinearElementPoint Current
        {
            get { throw new InvalidOperationException(); }
        }

        object IEnumerator.Current
        {
            get { return Current; }
        }

        public bool MoveNext()
        {
            return false;
        }

        public void Reset()
        {
        }

        public void Dispose()
        {
        }
    }
}
