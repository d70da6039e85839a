// Stand-in for the WiX Burn engine, the native program that hosts the installer's bootstrapper
// application (WixInstallBA): it creates the application through BootstrapperCore's factory (the
// host's .config names the application's assembly, as Burn's own BootstrapperCore.config does),
// keeps the bundle's variables, collects the log, and raises the engine's events that its caller
// asks for. It installs nothing.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

namespace WixInstallBA.Burn
{
    public class BurnEngine : IBootstrapperEngine
    {
        const int E_NOTFOUND = unchecked((int)0x80070490);
        const int E_MOREDATA = unchecked((int)0x800700EA);

        // The native layout of BootstrapperCore's Command, which the engine hands to the factory.
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        struct NativeCommand
        {
            public LaunchAction Action;
            public Display Display;
            public Restart Restart;
            [MarshalAs(UnmanagedType.LPWStr)] public string CommandLine;
            public int CmdShow;
            public ResumeType Resume;
            public IntPtr SplashScreen;
            public RelationType Relation;
            [MarshalAs(UnmanagedType.Bool)] public bool Passthrough;
            [MarshalAs(UnmanagedType.LPWStr)] public string LayoutDirectory;
        }

        public Dictionary<string, string> StringVariables { get; } = new Dictionary<string, string>();
        public List<string> LogLines { get; } = new List<string>();
        public IBootstrapperApplication Application { get; private set; }

        /// <summary>Creates the bootstrapper application for the command and starts it.</summary>
        public void Start(LaunchAction action, Display display, string commandLine = "")
        {
            var native = new NativeCommand { Action = action, Display = display, CommandLine = commandLine, LayoutDirectory = "" };
            IntPtr p = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(NativeCommand)));
            Command command;
            try
            {
                Marshal.StructureToPtr(native, p, false);
                command = (Command)Marshal.PtrToStructure(p, typeof(Command));
                Marshal.DestroyStructure(p, typeof(NativeCommand));
            }
            finally { Marshal.FreeHGlobal(p); }
            Application = new BootstrapperApplicationFactory().Create(this, ref command);
            Application.OnStartup();
        }

        /// <summary>Raises the apply events (begin, then complete).</summary>
        public void Apply()
        {
            Application.OnApplyBegin();
            Application.OnApplyComplete(0, ApplyRestart.None);
        }

        /// <summary>Raises the shutdown event.</summary>
        public void Shutdown()
        {
            Application.OnShutdown();
        }

        public void Log(LogLevel level, string wzMessage)
        {
            lock (LogLines) LogLines.Add(string.Format("[{0}] {1}", level, wzMessage));
        }

        public int GetVariableString(string wzVariable, IntPtr wzValue, ref int pcchValue)
        {
            string value;
            if (!StringVariables.TryGetValue(wzVariable, out value))
                return E_NOTFOUND;
            if (pcchValue < value.Length + 1)
            {
                pcchValue = value.Length + 1;
                return E_MOREDATA;
            }
            Marshal.Copy((value + "\0").ToCharArray(), 0, wzValue, value.Length + 1);
            pcchValue = value.Length;
            return 0;
        }

        public void SetVariableString(string wzVariable, IntPtr wzValue)
        {
            StringVariables[wzVariable] = Marshal.PtrToStringUni(wzValue);
        }

        public void Plan(LaunchAction action) { }
        public void Apply(IntPtr hwndParent) { Apply(); }
        public void Quit(int dwExitCode) { }

        public int GetVariableNumeric(string wzVariable, out long pllValue) { pllValue = 0; return E_NOTFOUND; }
        public int GetVariableVersion(string wzVariable, out long pqwValue) { pqwValue = 0; return E_NOTFOUND; }
        public void GetPackageCount(out int pcPackages) { pcPackages = 0; }
        public int FormatString(string wzIn, StringBuilder wzOut, ref int pcchOut) { throw new NotSupportedException(); }
        public int EscapeString(string wzIn, StringBuilder wzOut, ref int pcchOut) { throw new NotSupportedException(); }
        public void EvaluateCondition(string wzCondition, out bool pf) { throw new NotSupportedException(); }
        public void SendEmbeddedError(int dwErrorCode, string wzMessage, int dwUIHint, out int pnResult) { throw new NotSupportedException(); }
        public void SendEmbeddedProgress(int dwProgressPercentage, int dwOverallProgressPercentage, out int pnResult) { throw new NotSupportedException(); }
        public void SetUpdate(string wzLocalSource, string wzDownloadSource, long qwValue, UpdateHashType hashType, byte[] rgbHash, int cbHash) { throw new NotSupportedException(); }
        public void SetLocalSource(string wzPackageOrContainerId, string wzPayloadId, string wzPath) { throw new NotSupportedException(); }
        public void SetDownloadSource(string wzPackageOrContainerId, string wzPayloadId, string wzUrl, string wzUser, string wzPassword) { throw new NotSupportedException(); }
        public void SetVariableNumeric(string wzVariable, long llValue) { throw new NotSupportedException(); }
        public void SetVariableVersion(string wzVariable, long qwValue) { throw new NotSupportedException(); }
        public void CloseSplashScreen() { }
        public void Detect(IntPtr hwndParent) { throw new NotSupportedException(); }
        public int Elevate(IntPtr hwndParent) { throw new NotSupportedException(); }
        public void LaunchApprovedExe(IntPtr hwndParent, string wzApprovedExeForElevationId, string wzArguments, int dwWaitForInputIdleTimeout) { throw new NotSupportedException(); }
    }
}
