using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows;
using Bentley.Connect.Client.Service;

namespace LogCollector
    {
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
        {
        /// <summary>
        ///         <para>Initializes a new instance of the <see cref="App" /> class.</para>
        ///     </summary>
        public App ()
            {
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;
            }

        private void CurrentDomain_UnhandledException (object sender, UnhandledExceptionEventArgs e)
            {
            try
                {
                if (e.ExceptionObject == null)
                    {
                    WriteCrashLog("caught unhandled exception, but ExceptionObject was null");
                    return;
                    }

                var exceptionObj = e.ExceptionObject as Exception;
                if (exceptionObj != null)
                    {
                    WriteCrashLog(String.Format("CurrentDomain_UnhandledException Unhandled Exception caught: {0}", e.ExceptionObject));
                    }
                else
                    {
                    WriteCrashLog($"{MethodBase.GetCurrentMethod().Name}() caught unhandled exception, but ExceptionObject was not a System.Exception, Object is {e.ExceptionObject.ToString()}");
                    }
                }
            catch (Exception ex)
                {
                // we don't want the exception handler to throw another exception, because it overwrites the original crash log, so we simply swallow it.
                }
            }

        private static void WriteCrashLog(string error)
            {
            var logPath = (ApiRunMode.Server == DesktopApiRunMode.GetApiRunMode()) ?
                System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Bentley", "Logs") :
                System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Bentley", "Logs");

            if (!Directory.Exists(logPath))
                {
                Directory.CreateDirectory(logPath);
                }
            var logFile = Path.Combine(logPath, "LogCollector.Crash.log");
            File.WriteAllText(logFile, error);
            }

        protected override void OnStartup (StartupEventArgs e)
            {
            var args2 = Environment.GetCommandLineArgs();
            if (args2.Length > 1)
                {
                var lang = args2[1];
                var langSplit = lang.Split(new char[] {Convert.ToChar(":")});
                if (langSplit.Length > 1)
                    {
                    var langValue = langSplit[1];
                    SetUICulture(langValue, Thread.CurrentThread);
                    }
                else
                    {
                    SetInstalledUICulture();
                    }
                }
            else
                {
                SetInstalledUICulture();
                }
            }

        private static void SetInstalledUICulture ()
            {
            try
                {
                var directoryName = Path.GetDirectoryName(new Uri((Assembly.GetExecutingAssembly()).CodeBase).LocalPath);
                var multiSupportini = Path.Combine(directoryName, "MultiLingualSupport.ini");
                if (File.Exists(multiSupportini))
                    {
                    using (StreamReader r = new StreamReader(multiSupportini))
                        {
                        //iterate over all the lines
                        while (!r.EndOfStream)
                            {
                            //Read the line
                            var line = r.ReadLine();
                            // lets find the setting for default language
                            if (line.StartsWith("DEFAULT_LANGUAGE"))
                                {
                                var spl = line.Split(new char[] {'='});
                                SetUICulture( spl[1].Trim (), Thread.CurrentThread);
                                break;
                                }
                            }
                        }
                    }
                }
            catch
            {
                //do nothing
            }
            }

        public static void SetUICulture (string culture, Thread thread)
            {
            try
                {
                System.Globalization.CultureInfo uiCulture = System.Globalization.CultureInfo.CreateSpecificCulture(culture);

                // we apply culture to each thread in current process
                System.Globalization.CultureInfo.DefaultThreadCurrentUICulture = uiCulture;
                System.Globalization.CultureInfo.DefaultThreadCurrentCulture = uiCulture;

                //Set for the thread
                thread.CurrentCulture = uiCulture;
                thread.CurrentUICulture = uiCulture;
                }
            catch
            {
                //do nothing
            }
            }

        /// <summary>
        ///         <para>InitializeComponent</para>
        ///     </summary>
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent ()
            {
            this.StartupUri = new System.Uri("MainWindow.xaml", System.UriKind.Relative);
            }

        /// <summary>
        ///         <para>Application Entry Point.</para>
        ///     </summary>
        [System.STAThreadAttribute()]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public static void Main ()
            {
            App app = new App();
            app.InitializeComponent();
            app.Run();
            }
        }
    }
