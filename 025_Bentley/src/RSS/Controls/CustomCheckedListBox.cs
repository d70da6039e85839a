namespace Bentley.RSS.Controls
{
    using System.ComponentModel;
    using System.Windows.Forms;

    /// <summary>Extends the default CheckedListBox control by making its items' height taller than with the default property.</summary>
    [ToolboxItem(true)]
    public class CustomCheckedListBox : CheckedListBox
    {
        /// <summary>Gets or sets the item height.</summary>
        public override int ItemHeight
        {
            // Every row is 21 pixels high no matter what is set; the setter still passes the value
            // to the base class.
            get { return 21; }
            set { base.ItemHeight = value; }
        }
    }
}
