using System.Collections;

namespace  Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Enumerates only the first count items of the array, so unused slots at the end are skipped.
    /// </summary>
    internal class ArraySubsetEnumerator : IEnumerator
        {
        #region constructor
        public ArraySubsetEnumerator (object[] array, int count)
            {
            this.array    = array;
            this.total    = count;
            this.current  = -1;   // current index always points to the last returned position
            }
        #endregion constructor

        #region IEnumerator Members

        /// <summary>
        /// With count 3, this returns true three times, for indexes 0 to 2, then false. A count of
        /// zero or less gives no items.
        /// </summary>
        public bool MoveNext()
            {
            // if not reached the end of the array subset, move forward and return true
            if (current < total - 1)
                {
                current++;
                return true;
                }
            else
                {
                return false;
                }
            }

        public void Reset()
            {
            current = -1;
            }

        public object Current
            {
            get
                {
                // Once past the end, Current keeps returning the last item rather than failing.
                if (current == -1)  // if not MoveNext()ed yet, return null
                    return null;

                return array[current];
                }
            }
        #endregion

        #region fields
        private int     total;
        private int     current;
        private object[] array;
        #endregion fields
        }
    }
