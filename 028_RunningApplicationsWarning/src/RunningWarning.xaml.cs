/*
 * Warns about running applications before setup continues, and moves past this page on its own
 * once none are found. A view model runs the application search, stores the result as a
 * semicolon-joined engine string variable and refills a bound list. The list refill goes through
 * the dispatcher that the control stored in a static field. When the refilled list is empty, an
 * event fires and the control's handler goes to the next page.
 */
namespace RunningApplicationsWarning
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Threading;
    using CheckRunningApplications;
    using WixInstallBA;
    using CA = System.Diagnostics.CodeAnalysis; //avoid conflict with System.Diagnostics

    internal class RunningWarningViewModel : SetupNotifyPropertyChanged
    {
        /// <summary>
        /// Raised on the UI dispatcher only when the search returned a non-null result and the list
        /// is empty after the refill; the control subscribes to it to leave the page.
        /// </summary>
        public EventHandler<EventArgs> NoMoreProductsFound;

        RelayCommand m_retryCommand;
        ObservableCollection<string> m_products;

        public RelayCommand RetryCommand
        {
            get
            {
                // Each retry starts a new thread running SearchProducts, so the search does not
                // block the UI thread that handled the click.
                return m_retryCommand ?? (m_retryCommand = new RelayCommand(param => { System.Threading.Thread thread = new System.Threading.Thread(() => this.SearchProducts()); thread.Start(); }));
            }
        }

        public ObservableCollection<string> Products
        {
            get { return m_products ?? (m_products = new ObservableCollection<string>()); }
        }

        Visibility m_scanningVisibility;
        public Visibility ScanningVisibility
        {
            get { return m_scanningVisibility; }
            set
            {
                m_scanningVisibility = value;
                OnPropertyChanged("ScanningVisibility");
            }
        }

        private bool m_isActionAllowed = true;
        public bool IsActionAllowed
        {
            get { return m_isActionAllowed; }
            set
            {
                m_isActionAllowed = value;
                OnPropertyChanged("IsActionAllowed");
            }
        }

        /// <summary>
        /// True shows the scanning indicator and turns IsActionAllowed off; false hides the
        /// indicator and turns it back on.
        /// </summary>
        private void SetSearchingStatus(bool status)
        {
            if (status)
            {
                ScanningVisibility = Visibility.Visible;
                IsActionAllowed = false;
            }
            else
            {
                ScanningVisibility = Visibility.Hidden;
                IsActionAllowed = true;
            }
        }

        internal void SearchProducts()
        {
            // Search for Bentley applications
            SetSearchingStatus(true);
            IEnumerable<string> runningProducts = BentleyApplicationSearch.GetBentleyRunningApplications();

            if (runningProducts != null)
            {
                // Names are joined with semicolons, so ["A", "B"] is stored as "A;B" and an empty
                // result is stored as an empty string.
                global::WixInstallBA.WixInstallBA.SetupModel.Engine.StringVariables["LCSBentleyRunningApps"] = String.Join(";", runningProducts.ToArray());
                if (RunningWarning.s_uiThread != null)
                {
                    // BeginInvoke only queues the refill, so it can run after SearchProducts has
                    // returned and cleared the scanning status.
                    RunningWarning.s_uiThread.BeginInvoke(new Action(() =>
                    {
                        Products.Clear();
                        foreach (string product in runningProducts)
                        {
                            Products.Add(product);
                        }

                        // Count is checked after the refill, so the event fires only when the
                        // search returned no names.
                        if (NoMoreProductsFound != null && Products.Count == 0)
                            NoMoreProductsFound(this, new EventArgs());
                    }));
                }
            }
            // Also reached when the search returned null, in which case the list keeps its
            // previous contents.
            SetSearchingStatus(false);
        }
    }

    /// <summary>
    /// Interaction logic for RunningWarning.xaml
    /// </summary>
    public partial class RunningWarning : UserControlBase
    {
        /// <summary>
        /// Each new instance overwrites this shared dispatcher. While it is null, searches still
        /// set the engine variable but never refill the list or raise the event.
        /// </summary>
        internal static Dispatcher s_uiThread = null;
        [CA.SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal System.Windows.Controls.Grid RunningWarningPage;
        [CA.SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal System.Windows.Controls.Image WarningIcon;
        [CA.SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal System.Windows.Controls.ListBox RunningApplicationList;
        [CA.SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal System.Windows.Controls.StackPanel ScanningMachine;
        [CA.SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal System.Windows.Controls.Button RetryButton;

        public RunningWarning()
        {
            s_uiThread = this.Dispatcher;
            var runningWarningViewModel = new RunningWarningViewModel() { IsActionAllowed = true, ScanningVisibility = Visibility.Hidden };
            runningWarningViewModel.NoMoreProductsFound += OnNoMoreProductFound;
            DataContext = runningWarningViewModel;
            InitializeComponent();
            // The first search runs on the constructing thread and blocks until the search
            // returns; only the list refill is queued.
            runningWarningViewModel.SearchProducts();
        }

        private void OnNoMoreProductFound(object sender, EventArgs e)
        {
            ButtonClick_PageChangeNext(this, null);
        }
    }
}
