/*
 * Defines two integer state codes: Empty is 0 and DifferentByChild is 1.
 */
using Bentley.ECExchangeApplication.Utilities;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    abstract class StateImages
    {
        public const int Empty = 0;
        public const int DifferentByChild = 1;
    }
}
