// Stand-in for the installer's bootstrapper application WixInstallBA, which the Burn engine hosts:
// it has no wizard; on startup it registers the extensions (IBeBootstrapperApplication classes in
// the *Extensions.dll assemblies beside it) and plans the command's action.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

[assembly: BootstrapperApplication(typeof(WixInstallBA.WixInstallBA))]

namespace WixInstallBA
{
    /// <summary>An extension of the bootstrapper application, registered on startup.</summary>
    public interface IBeBootstrapperApplication
    {
        void Register(BootstrapperApplication baApplication);
    }

    public class WixInstallBA : BootstrapperApplication
    {
        public static SetupModel SetupModel { get; private set; }

        public WixInstallBA()
        {
            SetupModel = new SetupModel(this);
        }

        // No UI thread to wait for: startup runs Run to its end.
        public override bool AsyncExecution { get { return false; } }

        protected override void Run()
        {
            foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*Extensions.dll"))
                RegisterExtensions(Assembly.Load(AssemblyName.GetAssemblyName(file)));
            SetupModel.Plan(Command.Action);
        }

        /// <summary>Creates each extension class of the assembly and registers it with this application.</summary>
        public void RegisterExtensions(Assembly assembly)
        {
            Type[] types;
            try { types = assembly.GetTypes(); }
            catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
            foreach (Type type in types.Where(t => t.IsClass && !t.IsAbstract && typeof(IBeBootstrapperApplication).IsAssignableFrom(t)))
                ((IBeBootstrapperApplication)Activator.CreateInstance(type, true)).Register(this);
        }
    }

    /// <summary>The setup's state shared by the application and its extensions.</summary>
    public class SetupModel
    {
        readonly BootstrapperApplication m_application;

        public SetupModel(BootstrapperApplication application)
        {
            m_application = application;
        }

        public Engine Engine { get { return m_application.Engine; } }

        public LaunchAction PlannedAction { get; set; }

        public void Plan(LaunchAction action)
        {
            PlannedAction = action;
            Engine.Plan(action);
        }

        public void SetStringVariable(string name, string value)
        {
            Engine.StringVariables[name] = value;
        }

        /// <summary>The variable's value, or an empty string when the bundle doesn't define it.</summary>
        public string SafeStringVariable(string name)
        {
            return Engine.StringVariables.Contains(name) ? Engine.StringVariables[name] : string.Empty;
        }
    }
}
