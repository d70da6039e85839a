// Stand-in for the WPF helpers of the installer's bootstrapper application WixInstallBA that its
// pages build on: property-change notification, a relay command, and the wizard page base.
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace WixInstallBA
{
    public class SetupNotifyPropertyChanged : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public class RelayCommand : ICommand
    {
        readonly Action<object> m_execute;

        public RelayCommand(Action<object> execute)
        {
            m_execute = execute;
        }

        public event EventHandler CanExecuteChanged { add { } remove { } }
        public bool CanExecute(object parameter) { return true; }
        public void Execute(object parameter) { m_execute(parameter); }
    }

    /// <summary>A page of the setup wizard.</summary>
    public class UserControlBase : UserControl
    {
        /// <summary>Raised when the page asks the wizard for the next page.</summary>
        public event EventHandler PageChangeNext;

        protected void ButtonClick_PageChangeNext(object sender, RoutedEventArgs e)
        {
            PageChangeNext?.Invoke(this, EventArgs.Empty);
        }
    }
}
