/*
 * Describes a toolbar source: callers read its current page-change arguments and subscribe to
 * button-state events, which carry a count in ChangeToolbarButtonsStateEventArgs.
 */
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    public interface IToolbarProvider
        {
        #region Public interface properties

        PageChangedEventArgs PageChangedEventArgs
            {
            get;
            }
        #endregion

        #region Public IToolbarProvider events
        event ChangeToolbarButtonsStateEventHandler ChangeToolbarButtonsState;
        #endregion
        }
}
