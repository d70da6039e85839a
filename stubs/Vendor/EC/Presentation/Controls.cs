// Stand-in for the maker's EC WinForms controls (Bentley.EC.Controls): the navigation tree over the
// navigation service (context menus from the command manager, commands to the command executor,
// selection raised through the event hooks), the content control that shows the view of the
// selected node through the registered content-group renderers, and a plain query dialog that picks the search classes of the connection's schemas.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Bentley.Collections;
using Bentley.EC.AbstractUI;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.ECSystem.Extensibility;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.EC.Controls
{
    /// <summary>The tree of a NavigationControl.</summary>
    public class NavigationTreeView : TreeView
    {
    }

    /// <summary>Shows the navigation nodes of the open connections of its connection service.</summary>
    public class NavigationControl : UserControl
    {
        internal static event Action<object, RepositoryConnection, NavNode> NodeSelected;

        private readonly NavigationTreeView m_tree = new NavigationTreeView();
        private readonly IExtendedParameters m_extendedParameters = Bentley.Collections.ExtendedParameters.Create();

        public NavigationControl()
        {
            m_tree.Dock = DockStyle.Fill;
            m_tree.HideSelection = false;
            m_tree.BeforeExpand += OnBeforeExpand;
            m_tree.AfterSelect += OnAfterSelect;
            m_tree.NodeMouseClick += OnNodeMouseClick;
            Controls.Add(m_tree);
        }

        public IExtendedParameters ExtendedParameters { get { return m_extendedParameters; } }
        public bool HideRootNodes { get; set; }
        public ECSession Session { get; set; }
        public object EventHub { get; set; }
        public bool ActivateOnDoubleClick { get; set; }

        public NavNode SelectedNode
        {
            get { return m_tree.SelectedNode == null ? null : (NavNode)m_tree.SelectedNode.Tag; }
        }

        private RepositoryConnection ConnectionOf(TreeNode node)
        {
            while (node.Parent != null)
                node = node.Parent;
            return m_connections[node.Index];
        }

        private readonly List<RepositoryConnection> m_connections = new List<RepositoryConnection>();

        public override void Refresh()
        {
            Refresh(true);
        }

        /// <summary>Reloads the tree from the navigation service, keeping the expanded nodes and the selection.</summary>
        public void Refresh(bool reload)
        {
            base.Refresh();
            if (!reload || Session == null)
                return;
            List<string> expanded = new List<string>();
            CollectExpanded(m_tree.Nodes, expanded);
            string selected = m_tree.SelectedNode == null ? null : KeyText((NavNode)m_tree.SelectedNode.Tag);
            m_tree.BeginUpdate();
            try
            {
                m_tree.Nodes.Clear();
                m_connections.Clear();
                object value;
                RepositoryConnectionService service = m_extendedParameters.TryGetValue("RepositoryConnectionService", out value) ? value as RepositoryConnectionService : null;
                if (service == null)
                    return;
                ProviderFilter filter;
                NamedValueAccessor<ProviderFilter, ProviderFilter>.TryGetFrom(m_extendedParameters, out filter);
                foreach (RepositoryConnection connection in service.GetOpenConnections(Session, null))
                {
                    if (filter != null && !filter.Accepts(connection.RepositoryIdentifier.ECPluginID))
                        continue;
                    foreach (NavNode node in NavigationServiceFactory.GetService().GetRootNodes(connection, m_extendedParameters))
                    {
                        m_connections.Add(connection);
                        m_tree.Nodes.Add(CreateTreeNode(node));
                    }
                }
                Restore(m_tree.Nodes, expanded, selected);
            }
            finally
            {
                m_tree.EndUpdate();
            }
        }

        private static string KeyText(NavNode node)
        {
            return node.Key.TypeSystem + "|" + node.Key.ClassName + "|" + node.Key.InstanceId;
        }

        private static void CollectExpanded(TreeNodeCollection nodes, List<string> expanded)
        {
            foreach (TreeNode node in nodes)
                if (node.IsExpanded)
                {
                    expanded.Add(KeyText((NavNode)node.Tag));
                    CollectExpanded(node.Nodes, expanded);
                }
        }

        private void Restore(TreeNodeCollection nodes, List<string> expanded, string selected)
        {
            foreach (TreeNode node in nodes)
            {
                string key = KeyText((NavNode)node.Tag);
                if (expanded.Contains(key) || nodes == m_tree.Nodes)
                {
                    node.Expand();
                    Restore(node.Nodes, expanded, selected);
                }
                if (key == selected)
                    m_tree.SelectedNode = node;
            }
        }

        private static TreeNode CreateTreeNode(NavNode navNode)
        {
            TreeNode treeNode = new TreeNode(navNode.Label);
            treeNode.Tag = navNode;
            if (navNode.HasChildren)
                treeNode.Nodes.Add(new TreeNode());
            return treeNode;
        }

        private void OnBeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            if (e.Node.Nodes.Count == 1 && e.Node.Nodes[0].Tag == null)
            {
                e.Node.Nodes.Clear();
                foreach (NavNode child in NavigationServiceFactory.GetService().GetChildren(ConnectionOf(e.Node), (NavNode)e.Node.Tag, m_extendedParameters))
                    e.Node.Nodes.Add(CreateTreeNode(child));
            }
        }

        private void OnAfterSelect(object sender, TreeViewEventArgs e)
        {
            NavNode navNode = (NavNode)e.Node.Tag;
            EventHookManager.RaiseEvent(AUIEvent.APPLICATION, 0, new KeySelectedEvent(navNode));
            if (NodeSelected != null)
                NodeSelected(EventHub, ConnectionOf(e.Node), navNode);
        }

        private void OnNodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            if (e.Button != MouseButtons.Right)
                return;
            m_tree.SelectedNode = e.Node;
            ContextMenuFor(e.Node).Show(m_tree, e.Location);
        }

        /// <summary>The context menu of a node: the command manager's items, each run through the command executor.</summary>
        internal ContextMenuStrip ContextMenuFor(TreeNode treeNode)
        {
            RepositoryConnection connection = ConnectionOf(treeNode);
            ContextMenuStrip menu = new ContextMenuStrip();
            foreach (AUICommandItem item in AUICommandManager.GetInstance().GetCommandItems(Session, (NavNode)treeNode.Tag, null))
            {
                if (item.IsSeparator)
                {
                    menu.Items.Add(new ToolStripSeparator());
                    continue;
                }
                AUICommandItem command = item;
                ToolStripMenuItem menuItem = new ToolStripMenuItem(command.Label);
                menuItem.Name = command.CommandId;
                menuItem.Enabled = command.Enabled;
                menuItem.Click += delegate { AUICommandExecutor.GetInstance().ExecuteCommand(connection, command.CommandId, command.CommandArgs); };
                menu.Items.Add(menuItem);
            }
            return menu;
        }

        /// <summary>Selects the node of the same key, expanding its parents.</summary>
        public void SelectNode(RepositoryConnection connection, NavNode navNode)
        {
            if (navNode == null)
                return;
            TreeNode found = Find(m_tree.Nodes, KeyText(navNode));
            if (found != null)
                m_tree.SelectedNode = found;
        }

        private TreeNode Find(TreeNodeCollection nodes, string key)
        {
            foreach (TreeNode node in nodes)
            {
                if (node.Tag != null && KeyText((NavNode)node.Tag) == key)
                    return node;
                bool collapsed = !node.IsExpanded;
                if (node.Nodes.Count > 0)
                {
                    node.Expand();
                    TreeNode found = Find(node.Nodes, key);
                    if (found != null)
                        return found;
                    if (collapsed)
                        node.Collapse();
                }
            }
            return null;
        }
    }

    /// <summary>Draws a content group of a given display type into a panel.</summary>
    public interface IContentGroupRenderer
    {
        string[] DisplayTypes { get; }
        void DisplayContentGroup(ECSession session, NavNode navNode, ContentGroup group, ContentControl mainControl, Panel contentPanel, IExtendedParameters extendedParameters);
    }

    /// <summary>Shows the view of the node selected in a navigation control of the same event hub.</summary>
    public class ContentControl : UserControl
    {
        private static readonly List<IContentGroupRenderer> s_renderers = new List<IContentGroupRenderer>();
        private readonly Panel m_panel = new Panel();

        public static void RegisterContentGroupRenderer(IContentGroupRenderer renderer)
        {
            s_renderers.RemoveAll(r => r.GetType() == renderer.GetType());
            s_renderers.Add(renderer);
        }

        public ContentControl()
        {
            m_panel.Dock = DockStyle.Fill;
            Controls.Add(m_panel);
            NavigationControl.NodeSelected += OnNodeSelected;
            Disposed += delegate { NavigationControl.NodeSelected -= OnNodeSelected; };
        }

        public bool HideRootNodes { get; set; }
        public ECSession Session { get; set; }
        public object EventHub { get; set; }

        private void OnNodeSelected(object eventHub, RepositoryConnection connection, NavNode navNode)
        {
            if (eventHub != EventHub)
                return;
            m_panel.Controls.Clear();
            ECView view = ViewServiceFactory.GetService().GetView(connection, navNode, null);
            foreach (ContentGroup group in view.ContentGroups)
                foreach (IContentGroupRenderer renderer in s_renderers)
                    if (Array.IndexOf(renderer.DisplayTypes, group.DisplayType) >= 0)
                        renderer.DisplayContentGroup(Session, navNode, group, this, m_panel, null);
        }
    }

    /// <summary>A plain query dialog: the classes of the connection's schemas, checked ones searched.</summary>
    public partial class QueryForm : Form
    {
        private readonly CheckedListBox m_classes = new CheckedListBox();
        private readonly List<IECClass> m_classList = new List<IECClass>();
        private ECQuery m_query;

        public QueryForm(RepositoryConnection connection) : this(connection, new ECQuery()) { }

        public QueryForm(RepositoryConnection connection, ECQuery query)
        {
            m_query = query;
            Text = "Query";
            ClientSize = new Size(360, 320);
            StartPosition = FormStartPosition.CenterParent;
            m_classes.Dock = DockStyle.Fill;
            m_classes.CheckOnClick = true;
            foreach (IECSchema schema in PersistenceServiceFactory.GetService().GetSchemas(connection))
                foreach (IECClass ecClass in schema.GetClasses())
                {
                    if (ecClass is IECRelationshipClass)
                        continue;
                    m_classList.Add(ecClass);
                    bool searched = query.SearchClasses.Count > 0 && ((List<SearchClass>)query.SearchClasses).Exists(s => s.Class == ecClass);
                    m_classes.Items.Add(schema.Name + ": " + (ecClass.DisplayLabel ?? ecClass.Name), searched);
                }
            FlowLayoutPanel buttons = new FlowLayoutPanel();
            buttons.Dock = DockStyle.Bottom;
            buttons.FlowDirection = FlowDirection.RightToLeft;
            buttons.Height = 36;
            Button cancel = new Button();
            cancel.Text = "Cancel";
            cancel.DialogResult = DialogResult.Cancel;
            Button ok = new Button();
            ok.Text = "OK";
            ok.Name = "okButton";
            ok.Click += delegate { BuildQuery(); DialogResult = DialogResult.OK; };
            // OK stays disabled until a class is ticked (ItemCheck comes before the new state is kept).
            m_classes.ItemCheck += (sender, e) => ok.Enabled = m_classes.CheckedItems.Count + (e.NewValue == CheckState.Checked ? 1 : 0) - (e.CurrentValue == CheckState.Checked ? 1 : 0) > 0;
            Load += delegate { ok.Enabled = m_classes.CheckedItems.Count > 0; };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            Controls.Add(m_classes);
            Controls.Add(buttons);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        private void BuildQuery()
        {
            ECQuery query = new ECQuery();
            foreach (int index in m_classes.CheckedIndices)
                query.AddSearchClass(m_classList[index]);
            foreach (IECProperty property in m_query.SelectClause.SelectedProperties)
                query.SelectClause.SelectedProperties.Add(property);
            query.SelectClause.SelectAllProperties = m_query.SelectClause.SelectAllProperties;
            m_query = query;
        }

        public ECQuery Query { get { return m_query; } }
    }
}
