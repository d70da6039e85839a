// Stand-in for AxSHDocVw.AxWebBrowser, the ActiveX wrapper of the system's web browser (there is
// no COM here): the WinForms WebBrowser with the wrapper's Navigate signature and OcxState.
using System.ComponentModel;
using System.Windows.Forms;

namespace AxSHDocVw
    {
    public class AxWebBrowser : WebBrowser, ISupportInitialize
        {
        public AxHost.State OcxState { get; set; }

        public void Navigate (string url, ref object flags, ref object targetFrameName, ref object postData, ref object headers)
            {
            Navigate (url);
            }

        public void BeginInit () { }

        public void EndInit () { }
        }
    }
