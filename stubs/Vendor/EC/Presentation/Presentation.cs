// Stand-in for the maker's EC presentation framework (Bentley.EC.AbstractUI and
// Bentley.EC.Presentation.*): display items and navigation nodes, the navigation, image, view and
// content services that hand each call to the providers registered by the plug-ins, command items
// with the command managers and executors that plug-ins extend, and the event hooks of the host.
using System;
using System.Collections.Generic;
using System.Drawing;
using Bentley.Collections;
using Bentley.EC.AbstractUI;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem.Extensibility;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.EC.AbstractUI
{
    /// <summary>An item shown to the user (a tree node), with its key and the objects kept beside it.</summary>
    public class AUIDisplayItem
    {
        private readonly OptimizedDictionary<object> m_extendedData = new OptimizedDictionary<object>();

        public AUIDisplayItem(ECTypedKey key)
        {
            Key = key;
        }

        public ECTypedKey Key { get; private set; }
        public string Label { get; set; }
        public OptimizedDictionary<object> ExtendedData { get { return m_extendedData; } }
        public IAddAndSetNamedValues<object> ExtendedDataValueSetter { get { return m_extendedData; } }
    }

    public class AUICommandItem
    {
        public AUICommandItem(string commandId, IExtendedParameters commandArgs, string label, string toolTip, string imageId, bool isSeparator, bool enabled, bool visible)
        {
            CommandId = commandId;
            CommandArgs = commandArgs;
            Label = label;
            ToolTip = toolTip;
            ImageID = imageId;
            IsSeparator = isSeparator;
            Enabled = enabled;
            Visible = visible;
        }

        public AUICommandItem(string commandId, string label, string imageId)
            : this(commandId, null, label, label, imageId, false, true, true)
        {
        }

        public AUICommandItem(string commandId, string label, string toolTip, string imageId, bool isSeparator, bool enabled, bool visible)
            : this(commandId, null, label, toolTip, imageId, isSeparator, enabled, visible)
        {
        }

        public string CommandId { get; private set; }
        public IExtendedParameters CommandArgs { get; set; }
        public string Label { get; set; }
        public string ToolTip { get; set; }
        public string ImageID { get; set; }
        public bool IsSeparator { get; private set; }
        public bool Enabled
        {
            get { return m_enabled; }
            set
            {
                m_enabled = value;
                if (EnabledChanged != null)
                    EnabledChanged(this, EventArgs.Empty);
            }
        }
        private bool m_enabled;

        /// <summary>Raised when Enabled is set, so a button or menu item shown for the item follows it.</summary>
        public event EventHandler EnabledChanged;
        public bool Visible { get; set; }
    }

    public class AUICommandItemList : List<AUICommandItem>
    {
        public AUICommandItemList(string id, string label)
        {
            ID = id;
            Label = label;
        }

        public string ID { get; private set; }
        public string Label { get; private set; }
    }

    /// <summary>Gives the commands (context menu) of a display item.</summary>
    public interface IAUICommandManagerExtension
    {
        AUICommandItemList GetCommandItems(ECSession session, AUIDisplayItem displayItem, IExtendedParameters context);
    }

    /// <summary>Runs commands with or without a connection; true when it handled the command.</summary>
    public interface IAUICommandConnectionlessExecutorExtension : IAUICommandExecutorExtension
    {
        bool ExecuteCommand(string commandId, IExtendedParameters parameters);
    }

    /// <summary>Runs the commands of a connection; true when it handled the command.</summary>
    public interface IAUICommandExecutorExtension
    {
        bool ExecuteCommand(RepositoryConnection connection, string commandID, IExtendedParameters parameters);
    }

    /// <summary>Gives the tool bars of a session.</summary>
    public interface IECToolBarProvider
    {
        AUICommandItemList[] GetToolBars(ECSession session, IExtendedParameters extendedParameters);
    }

    public class AUICommandManager
    {
        private static readonly AUICommandManager s_instance = new AUICommandManager();
        private readonly List<IAUICommandManagerExtension> m_extensions = new List<IAUICommandManagerExtension>();

        public static AUICommandManager GetInstance() { return s_instance; }

        public void RegisterExtension(IAUICommandManagerExtension extension)
        {
            m_extensions.Add(extension);
        }

        /// <summary>The commands that the registered extensions give for the item, in order.</summary>
        public AUICommandItemList GetCommandItems(ECSession session, AUIDisplayItem displayItem, IExtendedParameters context)
        {
            AUICommandItemList items = new AUICommandItemList("ContextMenu", "");
            foreach (IAUICommandManagerExtension extension in m_extensions.ToArray())
            {
                AUICommandItemList list = extension.GetCommandItems(session, displayItem, context);
                if (list != null)
                    items.AddRange(list);
            }
            return items;
        }
    }

    public class AUICommandExecutor
    {
        private static readonly AUICommandExecutor s_instance = new AUICommandExecutor();
        private readonly List<IAUICommandExecutorExtension> m_extensions = new List<IAUICommandExecutorExtension>();

        public static AUICommandExecutor GetInstance() { return s_instance; }

        public void RegisterExtension(IAUICommandExecutorExtension extension)
        {
            m_extensions.Add(extension);
        }

        /// <summary>Hands the command to each registered extension until one handles it.</summary>
        public bool ExecuteCommand(RepositoryConnection connection, string commandId, IExtendedParameters parameters)
        {
            foreach (IAUICommandExecutorExtension extension in m_extensions.ToArray())
                if (extension.ExecuteCommand(connection, commandId, parameters))
                    return true;
            return false;
        }
    }

    public static class AUIEvent
    {
        public const string APPLICATION = "AUIApplication";
    }

    /// <summary>Raised through the event hooks when the user selects a display item.</summary>
    public class KeySelectedEvent
    {
        public KeySelectedEvent(AUIDisplayItem displayItem)
        {
            DisplayItem = displayItem;
        }

        public AUIDisplayItem DisplayItem { get; private set; }
    }

}

namespace Bentley.ECSystem.Extensibility
{
    using Bentley.EC.AbstractUI;

    public static class RepositoryEvent
    {
        public const string APPLICATION = "RepositoryApplication";
    }

    public enum ApplicationEvent { ShutDown = 1 }

    public enum EventHookPoints { CloseECPlus = 2 }

    public interface IEventHookHandler
    {
        string[] ApplicationTypes { get; }
        bool EventCallback(string application, int hookCode, object args, ref int returnCode);
    }

    public static class EventHookManager
    {
        private static readonly List<IEventHookHandler> s_handlers = new List<IEventHookHandler>();

        public static void RegisterEventHook(IEventHookHandler handler)
        {
            if (!s_handlers.Contains(handler))
                s_handlers.Add(handler);
        }

        public static void UnregisterEventHook(IEventHookHandler handler)
        {
            s_handlers.Remove(handler);
        }

        /// <summary>Calls each handler registered for the application until one answers true.</summary>
        public static bool RaiseEvent(string application, int hookCode, object args)
        {
            int returnCode = 0;
            foreach (IEventHookHandler handler in s_handlers.ToArray())
                if (Array.IndexOf(handler.ApplicationTypes ?? new string[0], application) >= 0
                    && handler.EventCallback(application, hookCode, args, ref returnCode))
                    return true;
            return false;
        }
    }
}

namespace Bentley.EC.Presentation
{

    /// <summary>The providers of one service, one per plug-in id.</summary>
    public abstract class ProviderService<TProvider> where TProvider : class
    {
        private readonly List<TProvider> m_providers = new List<TProvider>();

        protected abstract ECPluginIdentifier IdentifierOf(TProvider provider);

        public bool IsProviderRegistered(string ecPluginId)
        {
            return m_providers.Exists(p => IdentifierOf(p).ECPluginID == ecPluginId);
        }

        public void AddProvider(TProvider provider)
        {
            m_providers.Add(provider);
        }

        protected IEnumerable<TProvider> Providers { get { return m_providers.ToArray(); } }
    }
}

namespace Bentley.EC.Presentation.Navigation
{
    public class NavNode : AUIDisplayItem
    {
        public NavNode(string typeSystem, string className, string instanceId)
            : base(new ECTypedKey(typeSystem, className, instanceId))
        {
        }

        public bool HasChildren { get; set; }
        public string CollapsedImageID { get; set; }
        public string ExpandedImageID { get; set; }
    }

    public abstract class NavigationProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract PageableContainer<NavNode> GetRootNodes(RepositoryConnection connection, IExtendedParameters extendedParameters);
        public abstract PageableContainer<NavNode> GetChildren(RepositoryConnection connection, NavNode ecNavNode, int pageSize, IExtendedParameters extendedParameters);
        public abstract NavNode GetNodeFromKey(RepositoryConnection connection, ECTypedKey key, IExtendedParameters extendedParameters);
        public abstract NavNode GetNodeByMoniker(RepositoryConnection connection, string moniker, IExtendedParameters extendedParameters);
        public abstract string GetMonikerByNode(RepositoryConnection connection, NavNode navNode, IExtendedParameters extendedParameters);
        public abstract NavNode GetParent(RepositoryConnection connection, NavNode ecNavNode, IExtendedParameters extendedParameters);
    }

    /// <summary>Asks each provider in turn; the first answer that is not null is the service's.</summary>
    public class NavigationService : Bentley.EC.Presentation.ProviderService<NavigationProvider>
    {
        protected override ECPluginIdentifier IdentifierOf(NavigationProvider provider)
        {
            return provider.GetECPluginIdentifier(null);
        }

        public IList<NavNode> GetRootNodes(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {
            List<NavNode> nodes = new List<NavNode>();
            foreach (NavigationProvider provider in Providers)
            {
                PageableContainer<NavNode> roots = provider.GetRootNodes(connection, extendedParameters);
                if (roots != null)
                    nodes.AddRange(roots);
            }
            return nodes;
        }

        public IList<NavNode> GetChildren(RepositoryConnection connection, NavNode navNode, IExtendedParameters extendedParameters)
        {
            List<NavNode> nodes = new List<NavNode>();
            foreach (NavigationProvider provider in Providers)
            {
                PageableContainer<NavNode> children = provider.GetChildren(connection, navNode, -1, extendedParameters);
                if (children != null)
                    nodes.AddRange(children);
            }
            return nodes;
        }

        public NavNode GetNodeFromKey(RepositoryConnection connection, ECTypedKey key)
        {
            foreach (NavigationProvider provider in Providers)
            {
                NavNode node = provider.GetNodeFromKey(connection, key, null);
                if (node != null)
                    return node;
            }
            return null;
        }

        public NavNode GetParent(RepositoryConnection connection, NavNode navNode, IExtendedParameters extendedParameters)
        {
            if (navNode == null)
                return null;
            foreach (NavigationProvider provider in Providers)
            {
                NavNode node = provider.GetParent(connection, navNode, extendedParameters);
                if (node != null)
                    return node;
            }
            return null;
        }
    }

    public static class NavigationServiceFactory
    {
        private static readonly NavigationService s_service = new NavigationService();
        public static NavigationService GetService() { return s_service; }
    }
}

namespace Bentley.EC.Presentation.Image
{
    public class ImageKey
    {
        public ImageKey(string id) : this(id, new Size(16, 16)) { }

        public ImageKey(string type, string id, Size size) : this(id, size)
        {
            Type = type;
        }

        public ImageKey(string id, Size size)
        {
            ID = id;
            Size = size;
            Type = "ECLiteralImage";
        }

        public string ID { get; private set; }
        public Size Size { get; private set; }
        public string Type { get; private set; }
    }

    public class ECImage
    {
        public ECImage(string type, string id)
        {
            Type = type;
            ID = id;
        }

        public string Type { get; private set; }
        public string ID { get; private set; }
        public System.Drawing.Image Image { get; set; }
        public bool IsDefault { get; set; }
        public string SuggestedFileName { get; set; }
    }

    public abstract class ImageProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract ECImage GetImage(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters extendedParameters);
        public abstract ImageKey GetKeyFromClass(RepositoryConnection connection, IECClass ecClass, Size size, IExtendedParameters extendedParameters);
    }

    public class ImageService : Bentley.EC.Presentation.ProviderService<ImageProvider>
    {
        protected override ECPluginIdentifier IdentifierOf(ImageProvider provider)
        {
            return provider.GetECPluginIdentifier(null);
        }

        /// <summary>The first key a provider has for the class's image, or null.</summary>
        public ImageKey GetKeyFromClass(RepositoryConnection connection, IECClass ecClass, Size size, IExtendedParameters extendedParameters)
        {
            foreach (ImageProvider provider in Providers)
            {
                ImageKey key = provider.GetKeyFromClass(connection, ecClass, size, extendedParameters);
                if (key != null)
                    return key;
            }
            return null;
        }

        /// <summary>The first image a provider has for the key, or null.</summary>
        public ECImage GetImage(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters extendedParameters)
        {
            foreach (ImageProvider provider in Providers)
            {
                ECImage image = provider.GetImage(connection, imageKey, extendedParameters);
                if (image != null)
                    return image;
            }
            return null;
        }
    }

    public static class ImageServiceFactory
    {
        private static readonly ImageService s_service = new ImageService();
        public static ImageService GetService() { return s_service; }
    }
}

namespace Bentley.EC.Presentation.View
{
    /// <summary>What a content control shows of a node: a display type, or the fields of queries.</summary>
    public class ContentGroup
    {
        private readonly List<Bentley.EC.Presentation.Content.FieldDisplayInfo> m_fields = new List<Bentley.EC.Presentation.Content.FieldDisplayInfo>();

        public string DisplayType { get; set; }
        public List<Bentley.EC.Persistence.Query.ECQuery> Queries { get; set; }
        public IList<Bentley.EC.Presentation.Content.FieldDisplayInfo> FieldDisplayInfos { get { return m_fields; } }

        /// <summary>One field a selected property of each search class of the queries (all its properties when the query selects all).</summary>
        public void GenerateFieldsFromQuery()
        {
            m_fields.Clear();
            if (Queries == null)
                return;
            foreach (Bentley.EC.Persistence.Query.ECQuery query in Queries)
                foreach (Bentley.EC.Persistence.Query.SearchClass searchClass in query.SearchClasses)
                {
                    IEnumerable<IECProperty> properties = query.SelectClause.SelectAllProperties
                        ? searchClass.Class.AllProperties() : query.SelectClause.SelectedProperties;
                    foreach (IECProperty property in properties)
                        if (!m_fields.Exists(f => f.Name == property.Name))
                            m_fields.Add(new Bentley.EC.Presentation.Content.FieldDisplayInfo(property.Name, property.DisplayLabel ?? property.Name, property.Name, false));
                }
        }
    }

    /// <summary>What is shown for a node: its content groups.</summary>
    public class ECView
    {
        public IList<ContentGroup> ContentGroups { get; set; }
    }

    public abstract class ViewProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract void GetView(RepositoryConnection connection, ECView ecView, NavNode navNode, string[] requiredFields, IExtendedParameters extendedParameters);
    }

    public class ViewService : Bentley.EC.Presentation.ProviderService<ViewProvider>
    {
        protected override ECPluginIdentifier IdentifierOf(ViewProvider provider)
        {
            return provider.GetECPluginIdentifier(null);
        }

        /// <summary>The view the providers build for the node.</summary>
        public ECView GetView(RepositoryConnection connection, NavNode navNode, IExtendedParameters extendedParameters)
        {
            ECView view = new ECView();
            foreach (ViewProvider provider in Providers)
                provider.GetView(connection, view, navNode, null, extendedParameters);
            if (view.ContentGroups == null)
                view.ContentGroups = new List<ContentGroup>();
            return view;
        }
    }

    public static class ViewServiceFactory
    {
        private static readonly ViewService s_service = new ViewService();
        public static ViewService GetService() { return s_service; }
    }
}

namespace Bentley.EC.Presentation.Content
{
    using Bentley.EC.Presentation.View;

    public class ContentProviderPageableContainer : PageableContainer<object>
    {
        public ContentProviderPageableContainer(ContentGroup contentGroup, RepositoryConnection connection, int count, int pageSize, IPageableContainerDataSupplier<object> supplier)
            : base(connection, count, pageSize, supplier)
        {
            ContentGroup = contentGroup;
        }

        public ContentGroup ContentGroup { get; private set; }
    }

    /// <summary>A column of a content group: the property (accessor) it shows.</summary>
    public class FieldDisplayInfo
    {
        public FieldDisplayInfo(string name, string displayLabel, string propertyAccessor, bool isInstanceLabelField)
        {
            Name = name;
            DisplayLabel = displayLabel;
            PropertyAccessor = propertyAccessor;
            IsInstanceLabelField = isInstanceLabelField;
        }

        public string Name { get; private set; }
        public string DisplayLabel { get; private set; }
        public string PropertyAccessor { get; private set; }
        public bool IsInstanceLabelField { get; private set; }
    }

    /// <summary>The contents of a group gathered from the providers, or the results of its query.</summary>
    public class ContentServicePageableContainer : PageableContainer<object>
    {
        public ContentServicePageableContainer(RepositoryConnection connection, List<object> items)
            : base(connection, items.Count, -1, new ForwardCursorDataSupplier<object>(items))
        {
        }

        public ContentServicePageableContainer(RepositoryConnection connection, int count, int pageSize, IEnumerable<IECInstance> instances, ContentGroup contentGroup)
            : base(connection, count, pageSize, new ForwardCursorDataSupplier<object>(new List<IECInstance>(instances).ConvertAll(i => (object)i)))
        {
            ContentGroup = contentGroup;
        }

        public ContentGroup ContentGroup { get; private set; }
        public bool IsReadOnly { get; set; }

        public IECInstance GetElementAsECInstance(int index)
        {
            return this[index] as IECInstance;
        }

        public bool TryGetBackedIECInstance(int index, out IECInstance instance)
        {
            instance = index >= 0 && index < Count ? this[index] as IECInstance : null;
            return instance != null;
        }

        /// <summary>One column a field: named after the field, its caption the field's property accessor.</summary>
        public static void AddColumnsByFieldInfo(System.Data.DataTable table, IList<FieldDisplayInfo> fields)
        {
            foreach (FieldDisplayInfo field in fields)
                table.Columns.Add(field.Name, typeof(object)).Caption = field.PropertyAccessor;
        }
    }

    public abstract class ContentProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract int GetContents(RepositoryConnection connection, IList<ContentProviderPageableContainer> contentProviderPageableContainers, ContentGroup contentGroup, NavNode navNode, int pageSize, IExtendedParameters extendedParameters);
    }

    public class ContentService : Bentley.EC.Presentation.ProviderService<ContentProvider>
    {
        protected override ECPluginIdentifier IdentifierOf(ContentProvider provider)
        {
            return provider.GetECPluginIdentifier(null);
        }

        public ContentServicePageableContainer GetContents(RepositoryConnection connection, ContentGroup contentGroup, NavNode navNode, int pageSize, IExtendedParameters extendedParameters)
        {
            List<ContentProviderPageableContainer> containers = new List<ContentProviderPageableContainer>();
            foreach (ContentProvider provider in Providers)
                provider.GetContents(connection, containers, contentGroup, navNode, pageSize, extendedParameters);
            List<object> items = new List<object>();
            foreach (ContentProviderPageableContainer container in containers)
                items.AddRange(container);
            return new ContentServicePageableContainer(connection, items);
        }
    }

    public static class ContentServiceFactory
    {
        private static readonly ContentService s_service = new ContentService();
        public static ContentService GetService() { return s_service; }
    }
}

namespace Bentley.ECObjects.Standards
{
    using Bentley.ECObjects.Instance;

    public static class InstanceLabel
    {
        /// <summary>The label of an instance: its display label, name or id.</summary>
        public static string Get(IECInstance instance)
        {
            foreach (string name in new[] { "DISPLAY_LABEL", "DisplayLabel", "NAME", "Name" })
            {
                IECPropertyValue value = instance[name];
                if (value != null && !value.IsNull && value.StringValue.Length > 0)
                    return value.StringValue;
            }
            return instance.InstanceId;
        }
    }
}
