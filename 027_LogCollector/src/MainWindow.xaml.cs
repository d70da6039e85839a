/*
 * Collects log files into one zip archive the user picks. The button handler asks for a target
 * path and fills a name-to-text dictionary through repeated GatherLogs calls. It then writes each
 * dictionary entry as a UTF-8 entry in a new zip and shuts the application down. GatherLogs reads
 * each file through LoadFile, which reports read failures in a message box and returns null so
 * that the file is skipped.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using System.IO;
using System.IO.Compression;
using System.Text;
using Microsoft.Win32;
using IWin32Window = System.Windows.Forms.IWin32Window;

#endregion

namespace LogCollector
    {
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : IWin32Window
        {
        public MainWindow ()
            {
            InitializeComponent();
            }

        /// <summary>
        /// Implementing IWin32Window lets this WPF window be passed as the owner of WinForms-style
        /// dialogs. WindowInteropHelper supplies the native window handle.
        /// </summary>
        public IntPtr Handle
            {
            get { return new WindowInteropHelper(this).Handle; }
            }

        private void ButtonBase_OnClick (object sender, RoutedEventArgs e)
            {
            var saveFileDialog = new SaveFileDialog();
            saveFileDialog.Filter = "Zip File|*.zip";
            saveFileDialog.Title = Properties.Resources.SaveTitle;
            // The dialog result is ignored. If the user cancels, FileName stays empty and the
            // check below stops the export.
            saveFileDialog.ShowDialog();

            if (string.IsNullOrEmpty(saveFileDialog.FileName))
                {
                MessageBoxEx.Show(this, Properties.Resources.NoFilename);
                return;
                }

            var fileName = saveFileDialog.FileName;

            // The old file must be removed first because the archive stream is opened with
            // FileMode.CreateNew, which fails if the file already exists.
            if (File.Exists(fileName))
                {
                try
                    {
                    File.Delete(fileName);
                    }
                catch
                    {
                    MessageBoxEx.Show(this, Properties.Resources.FileLocked);
                    return;
                    }
                }

            Dictionary<string, string> logs = new Dictionary<string, string>();

            // Each folder is looked up under both the per-user and the machine-wide data roots.
            // Only crash reports get an entry-name prefix, "Crash_".
            GatherLogs(logs, Path.Combine("Bentley", "Logs"));
            GatherLogs(logs, Path.Combine("Bentley", "Licensing", "Logs"));
            GatherLogs(logs, Path.Combine("Bentley", "FeatureTracking"));
            GatherLogs(logs, Path.Combine("Bentley", "CrashReports"), "*.log*", "Crash_");

            // The dictionary is empty when no matching files exist or every read failed. In that
            // case no zip is created.
            if (!logs.Any())
                {
                MessageBoxEx.Show(this, Properties.Resources.NoLogs);
                return;
                }

            using (var stream = new FileStream(fileName, FileMode.CreateNew))
                {
                // The archive is disposed before the FileStream, so the zip's central directory is
                // written while the stream is still open.
                using (ZipArchive archive = new ZipArchive(stream, ZipArchiveMode.Create, true))
                    {
                    foreach (var log in logs)
                        {
                        var entryFileName = log.Key;

                        // Dictionary keys are unique, so each entry name in the archive is unique
                        // as well.
                        var entry = archive.CreateEntry(entryFileName, CompressionLevel.Fastest);
                        using (var zipStream = entry.Open())
                            {
                            // The file was read as text and is written back as UTF-8, so the bytes
                            // in the archive can differ from the file's original encoding.
                            var text = Encoding.UTF8.GetBytes(log.Value);
                            zipStream.Write(text, 0, text.Length);
                            }
                        }
                    }
                }
            
            MessageBoxEx.Show(this, Properties.Resources.Done);

            Application.Current.Shutdown();
            }

        /// <summary>
        /// Files are found recursively and taken newest-first, but only the file name, not its
        /// subfolder, goes into the key. Files from the machine-wide root get a further
        /// "ServerMode_" prefix.
        /// </summary>
        private void GatherLogs (Dictionary<string, string> logDict, string directory, string filter = "*.log*", string outfilePrefix = "")
            {
            var userLogPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), directory);
            var commonLogPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), directory);

            if (Directory.Exists(userLogPath))
                {
                DirectoryInfo logInfo = new DirectoryInfo(userLogPath);
                var logFiles = logInfo.GetFiles(filter, SearchOption.AllDirectories).OrderByDescending(t => t.LastWriteTime).ToList();

                if (logFiles != null && logFiles.Count() > 0)
                    {
                    foreach (FileInfo file in logFiles)
                        {
                        var fileContent = LoadFile(file.FullName);

                        if (null == fileContent)
                            {
                            continue;
                            }

                        if (logDict.ContainsKey(outfilePrefix + file.Name))
                            {
                            // If a name is already taken, a new GUID is prepended to
                            // outfilePrefix. This reassignment lasts for the rest of the call. For
                            // example, "Crash_" becomes "<guid>Crash_", and every later file in
                            // this call keeps that prefix.
                            outfilePrefix = Guid.NewGuid().ToString() + outfilePrefix;
                            }
                        logDict.Add(outfilePrefix + file.Name, fileContent);
                        }

                    }
                }

            if (Directory.Exists(commonLogPath))
                {
                DirectoryInfo logInfo = new DirectoryInfo(commonLogPath);
                var logFiles = logInfo.GetFiles(filter, SearchOption.AllDirectories).OrderByDescending(t => t.LastWriteTime).ToList();

                if (logFiles != null && logFiles.Count() > 0)
                    {
                    foreach (FileInfo file in logFiles)
                        {
                        var fileContent = LoadFile(file.FullName);

                        if (null == fileContent)
                            {
                            continue;
                            }

                        // The same collision rule applies here, checked against the
                        // "ServerMode_"-prefixed key.
                        if (logDict.ContainsKey("ServerMode_" + outfilePrefix + file.Name))
                            {
                            outfilePrefix = Guid.NewGuid().ToString() + outfilePrefix;
                            }
                        logDict.Add("ServerMode_" + outfilePrefix + file.Name, fileContent);
                        }
                    }
                }
            }

        /// <summary>
        ///         <para>LoadFile</para>
        ///     </summary>
        private string LoadFile (string file)
            {
            // FileShare.ReadWrite lets the read succeed while another process still has the log
            // open for writing. Any failure is shown to the user and turned into null.
            try
                {
                using (FileStream stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                    using (StreamReader outFile = new StreamReader(stream))
                        {
                        return outFile.ReadToEnd();
                        }
                    }
                }
            catch (Exception ex)
                {
                MessageBoxEx.Show(this, Properties.Resources.LogLoadingError + ": " + ex.Message);
                return null;
                }
            }
        }
    }
