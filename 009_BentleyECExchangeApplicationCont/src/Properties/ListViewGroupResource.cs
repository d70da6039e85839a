using System;
using System.Runtime.Serialization;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls.Properties
    {
    /// <summary>
    /// A list view group as the forms' resources keep it (header and alignment); it reads back as a
    /// ListViewGroup. Mono's own ListViewGroup reads back without an item collection.
    /// </summary>
    [Serializable]
    internal sealed class ListViewGroupResource : IObjectReference
        {
        public string Header;
        public HorizontalAlignment Alignment;

        public object GetRealObject (StreamingContext context)
            {
            return new ListViewGroup (Header, Alignment);
            }
        }
    }
