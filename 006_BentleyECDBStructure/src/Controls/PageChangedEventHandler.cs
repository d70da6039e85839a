/*
 * Callback signature for handlers that receive a page number after a page change.
 */
namespace Bentley.EC.DBStructure.Controls
{

    public delegate void PageChangedEventHandler(object sender, PageChangedEventArgs args);


}
