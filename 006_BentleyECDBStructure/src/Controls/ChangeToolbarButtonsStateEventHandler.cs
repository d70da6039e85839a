/*
 * Declares the callback signature for subscribers to toolbar button-state change events.
 */
namespace Bentley.EC.DBStructure.Controls
{
    public delegate void ChangeToolbarButtonsStateEventHandler(object sender, ChangeToolbarButtonsStateEventArgs args);
}
