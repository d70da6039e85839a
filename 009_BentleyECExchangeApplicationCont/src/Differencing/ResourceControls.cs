using System.Windows.Forms;
using Bentley.ECExchange.Differencing;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>Shows the source and target sides of a compared file resource.</summary>
    internal class FileResourceControl : UserControl
        {
        public DiffManager DiffManager { get; set; }
        public ComparedPair Pair { get; set; }
        }

    /// <summary>Shows the source and target sides of a compared folder resource.</summary>
    internal class FolderResourceControl : FileResourceControl
        {
        }
    }
