using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Base form of the structure dialogs: a fixed dialog centred on its owner.
    /// </summary>
    [CLSCompliant(false)]
    public class DBStructForm : Form
    {
        public DBStructForm()
        {
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MaximizeBox = false;
        }
    }
}
