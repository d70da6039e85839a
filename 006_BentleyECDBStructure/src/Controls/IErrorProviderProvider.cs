/*
 * Defines a contract for attaching a message to a given Windows Forms control, alongside an
 * internal delegate of the same shape.
 */
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{

    internal delegate void ErrorProviderNotificationHandler(Control control, string message);
   public interface IErrorProviderProvider
		{
        #region Public IErrorProviderProvider functions

        void SetError( Control control, string message);
        #endregion
        }
}
