/*
 * Exposes the report categories, reports and report templates held by ECReportServer.Instance as a
 * navigation tree of NavNode objects. Root nodes are categories with no BaseCategory, and a
 * category's children are its sub-categories followed by its reports; templates are reached only
 * by key, moniker or parent lookup. Every node carries a key made of TYPESYSTEM, a class-name
 * string and the instance id, and it stores the backing instance in ExtendedData under
 * EXTENDEDDATAOBJECTKEY, which GetChildren and GetParent read back. Key and moniker lookups run
 * the other way, from an id through the server's Get*ById methods to a newly built node. Each
 * override that takes a connection rejects null arguments, returns null for connections
 * ECReportConnectionProvider does not support, and throws ClosedRepositoryException when the
 * connection is not open.
 */
namespace Bentley.EC.ReportingServices
{
    using System;
    using System.Collections.Generic;
    using Bentley.EC.Plugin;
    using Bentley.EC.Presentation.Navigation;
    using Bentley.EC.Presentation;
    using Bentley.ECSystem.Repository;
    using Bentley.Collections;
    using Bentley.EC.AbstractUI;

    /// <summary>
    /// Plugin that gives us the <see cref="NavNode"/> to represent the root of our ECReport NavTree.
    /// </summary>
    public class ECReportNavigationProvider : NavigationProvider
    {
        /// <summary>
        /// Type-system name written into every node key this provider builds. GetChildren,
        /// GetNodeFromKey, GetMonikerByNode and GetParent return null for keys with any other type
        /// system, so nodes built with a different value are treated as foreign.
        /// </summary>
        internal const string TYPESYSTEM = "Bentley.EC.ReportingServices.UI.TypeSystem";
        /// <summary>
        /// ExtendedData key under which each Create method stores the backing report object. The
        /// Get*FromNavNode helpers read it back with `as`, so a value of another interface type
        /// yields null.
        /// </summary>
        internal const string EXTENDEDDATAOBJECTKEY = "ECInstanceObject";

        internal const string PLUGIN_DISPLAY_NAME = "ECReportNavigation Plugin";
        /// <summary>
        /// Plugin id that GetECPluginIdentifier pairs with the localized display name.
        /// </summary>
        internal const string ECREPORT_PLUGINID = "Bentley.EC.ReportingServices";

        #region Private methods

        /// <summary>
        /// Helper method, create navnode for report category
        /// </summary>
        NavNode CreateReportCategoryNavNode(IECReportCategory reportCategoryInstance)
        {
            // The class-name string "REPORT_CATEGORY" is compared verbatim in GetChildren,
            // GetNodeFromKey, GetNodeByMoniker, GetMonikerByNode and GetParent, so every one of
            // these literals must stay identical.
            NavNode categroyNavNode = new NavNode(TYPESYSTEM, "REPORT_CATEGORY", reportCategoryInstance.Instance.InstanceId);
            categroyNavNode.Label = reportCategoryInstance.DisplayLabel;
            // Falls back to Name when DisplayLabel is null or empty. For example, a DisplayLabel
            // of "" and a Name of "Finance" give the label "Finance".
            if (categroyNavNode.Label == null || categroyNavNode.Label.Length==0)
            {
                categroyNavNode.Label = reportCategoryInstance.Name;
            }
            categroyNavNode.HasChildren = false;

            // HasChildren is worked out by building the real child list, which is then thrown
            // away. Child categories are built through this same method, so creating one category
            // node builds nodes for its whole sub-category tree.
            IList<NavNode> childLists = GetReportCategoryChildren(reportCategoryInstance);
            if (childLists.Count > 0)
            {
                categroyNavNode.HasChildren = true;
            }

            // Stores the category itself, so GetChildren and GetParent can recover it from the
            // node without asking the server by id.
            categroyNavNode.ExtendedDataValueSetter.Add(EXTENDEDDATAOBJECTKEY, reportCategoryInstance);

            categroyNavNode.CollapsedImageID = "ECLiteralImage://FolderClosed";
            categroyNavNode.ExpandedImageID = "ECLiteralImage://FolderOpen";

            return categroyNavNode;
        }

        /// <summary>
        /// Helper method, create navnode for  report
        /// </summary>
        static NavNode CreateReportNavNode(IECReport reportInstance)
        {
            // REPORT nodes are leaves. HasChildren stays false, and GetChildren returns an empty
            // list for them.
            NavNode reportNavNode = new NavNode(TYPESYSTEM, "REPORT", reportInstance.Instance.InstanceId);
            reportNavNode.Label = reportInstance.DisplayLabel;
            if (reportNavNode.Label == null || reportNavNode.Label.Length==0)
            {
                reportNavNode.Label = reportInstance.Name;
            }
            reportNavNode.HasChildren = false;

            reportNavNode.ExtendedDataValueSetter.Add(EXTENDEDDATAOBJECTKEY, reportInstance);

            reportNavNode.CollapsedImageID = "ECLiteralImage://Report";
            reportNavNode.ExpandedImageID = "ECLiteralImage://Report";

            return reportNavNode;
        }

        /// <summary>
        /// Helper method, create navnode for report template
        /// </summary>
        static NavNode CreateReportTemplateNavNode(IECReportTemplate reportTemplateInstance)
        {
            // Template nodes use the literal class name "REPORT_TEMPATE". The key, moniker and
            // parent lookups compare against that exact string.
            NavNode reportTemplateNavNode = new NavNode(TYPESYSTEM, "REPORT_TEMPATE", reportTemplateInstance.Instance.InstanceId);
            // The label is always Name; unlike categories and reports, there is no DisplayLabel
            // fallback.
            reportTemplateNavNode.Label = reportTemplateInstance.Name;
            reportTemplateNavNode.HasChildren = false;

            reportTemplateNavNode.ExtendedDataValueSetter.Add(EXTENDEDDATAOBJECTKEY, reportTemplateInstance);

            reportTemplateNavNode.CollapsedImageID = "ECLiteralImage://NewReport";
            reportTemplateNavNode.ExpandedImageID = "ECLiteralImage://NewReport";

            return reportTemplateNavNode;
        }

        #endregion Private methods

        #region Public Utility Methods
        /// <summary>
        /// Returns the IECReportCategory instance associated with the navnode.
        /// </summary>
        public static IECReportCategory GetReportCategoryObjectFromNavNode(AUIDisplayItem navNode)
        {
            // The `as` cast makes a node that holds a report or template, rather than a category,
            // yield null instead of throwing.
            return navNode.ExtendedData[EXTENDEDDATAOBJECTKEY] as IECReportCategory;
        }

        /// <summary>
        /// Returns the IECReport instance associated with the navnode.
        /// </summary>
        public static IECReport GetReportObjectFromNavNode(AUIDisplayItem navNode)
        {
            return navNode.ExtendedData[EXTENDEDDATAOBJECTKEY] as IECReport;
        }

        /// <summary>
        /// Returns the IECReportTemplate instance associated with the navnode.
        /// </summary>
        public static IECReportTemplate GetReportTemplateObjectFromNavNode(AUIDisplayItem navNode)
        {
            return navNode.ExtendedData[EXTENDEDDATAOBJECTKEY] as IECReportTemplate;
        }

        #endregion Public Utility Methods

        #region NavigationProvider abstract/virtual method overrides
        /// <summary>
        /// Create a list of <see cref="NavNode"/> objects to represent the children of the given report category instance.
        /// </summary>
        private List<NavNode> GetReportCategoryChildren(IECReportCategory reportCategoryInstance)
        {
            // Result order is sub-categories first, in the server's Categories order, then this
            // category's own reports in Reports order.
            List<NavNode> reportCategoryList = new List<NavNode>();

            // Sub-categories are found by scanning every server category and comparing its
            // BaseCategory instance id with this one. This means one full pass over Categories per
            // call.
            foreach (IECReportCategory reportCategory in ECReportServer.Instance.Categories)
            {
                // Root categories have no BaseCategory and are skipped here; GetRootNodes is the
                // method that lists them.
                if (reportCategory.BaseCategory != null &&
                    reportCategory.BaseCategory.Instance.InstanceId == reportCategoryInstance.Instance.InstanceId)
                {
                    NavNode categroyNavNode = CreateReportCategoryNavNode(reportCategory);
                    reportCategoryList.Add(categroyNavNode);
                }
            }

            foreach (IECReport Report in reportCategoryInstance.Reports)
            {
                NavNode reportNavNode = CreateReportNavNode(Report);
                reportCategoryList.Add(reportNavNode);
            }

            return reportCategoryList;
        }

        /// <summary>
        /// <see cref="NavigationProvider.GetRootNodes"/>
        /// </summary>
        public override Bentley.ECSystem.PageableContainer<NavNode> GetRootNodes(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {
            if (connection == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("connection"));

            ECReportConnectionProvider connectionProvider = new ECReportConnectionProvider();
            if (!ECReportConnectionProvider.SupportsConnection(connection))
                return null;

            // The state is queried through a freshly created ECReportConnectionProvider with null
            // extended parameters. Any state other than Open throws ClosedRepositoryException.
            if (connectionProvider.GetState(connection,null) != ConnectionState.Open)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new Bentley.ECSystem.Repository.ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier));

            List<NavNode> rootNodes = new List<NavNode>();

            // Only categories without a BaseCategory become roots. Reports and templates never
            // appear at the top level.
            foreach (IECReportCategory reportCategory in ECReportServer.Instance.Categories)
            {
                if (reportCategory.BaseCategory == null)
                {
                    NavNode categroyNavNode = CreateReportCategoryNavNode(reportCategory);
                    rootNodes.Add(categroyNavNode);
                }
            }

            // The complete list is built eagerly and wrapped in a forward cursor, with
            // rootNodes.Count as the item count.
            Bentley.ECSystem.PageableContainer<NavNode> returnVal = new Bentley.ECSystem.PageableContainer<NavNode>(connection.Session, rootNodes.Count, -1, new Bentley.ECSystem.ForwardCursorDataSupplier<NavNode>(rootNodes));

            return returnVal;
        }

        /// <summary>
        /// <see cref="NavigationProvider.GetChildren"/>
        /// </summary>
        public override Bentley.ECSystem.PageableContainer<NavNode> GetChildren(RepositoryConnection connection, NavNode ecNavNode, int pageSize, IExtendedParameters extendedParameters)
        {
            if (connection == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            if (ecNavNode == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("ecNavNode"));
            // The key must be present because the type-system and class-name checks below both
            // read it.
            if (ecNavNode.Key == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentException("ecNavNode.Key is null"));

            ECReportConnectionProvider connectionProvider = new ECReportConnectionProvider();
            if (!ECReportConnectionProvider.SupportsConnection(connection))
                return null;

            if (connectionProvider.GetState(connection,null) != ConnectionState.Open)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new Bentley.ECSystem.Repository.ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier));

            // A node from another type system gets null rather than an empty container.
            if (ecNavNode.Key.TypeSystem != TYPESYSTEM)
                return null;

            List<NavNode> childNodes = new List<NavNode>();

            // Only category nodes have children. REPORT and REPORT_TEMPATE nodes fall through with
            // the empty list and get an empty container, and pageSize is not consulted, so the
            // full list is always returned.
            if (ecNavNode.Key.ClassName == "REPORT_CATEGORY")
            {
                // find chidren and return
                IECReportCategory reportCategory = ecNavNode.ExtendedData[EXTENDEDDATAOBJECTKEY] as IECReportCategory;
                // The category comes from the node's ExtendedData, not from a server lookup. The
                // node therefore has to be one built by this provider, carrying its instance, and
                // a bare key is not enough.
                childNodes = GetReportCategoryChildren(reportCategory);
            }

            Bentley.ECSystem.PageableContainer<NavNode> returnVal = new Bentley.ECSystem.PageableContainer<NavNode>(connection.Session, childNodes.Count, -1, new Bentley.ECSystem.ForwardCursorDataSupplier<NavNode>(childNodes));
            return returnVal;

        }

        /// <summary>
        /// <see cref="NavigationProvider.GetNodeFromKey"/>.
        /// </summary>
        public override NavNode GetNodeFromKey(Bentley.ECSystem.Repository.RepositoryConnection connection, Bentley.ECSystem.ECTypedKey key, IExtendedParameters extendedParameters)
        {
            if (connection == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            if (key == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("key"));

            ECReportConnectionProvider connectionProvider = new ECReportConnectionProvider();
            if (!ECReportConnectionProvider.SupportsConnection(connection))
                return null;

            if (connectionProvider.GetState(connection,null) != ConnectionState.Open)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new Bentley.ECSystem.Repository.ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier));

            // Keys from other type systems, or with a null or empty instance id, return null
            // before any server lookup.
            if (key.TypeSystem != TYPESYSTEM || String.IsNullOrEmpty(key.InstanceId))
                return null;

            NavNode navnode = null;

            // Each known class name resolves its id through the matching
            // ECReportServer.Instance.Get*ById call. An unrecognised class name leaves navnode
            // null.
            if (key.ClassName == "REPORT_CATEGORY")
            {
                IECReportCategory reportCategory = ECReportServer.Instance.GetCategoryById(key.InstanceId);
                navnode = CreateReportCategoryNavNode(reportCategory);
            }
            else if (key.ClassName == "REPORT")
            {
                IECReport report = ECReportServer.Instance.GetReportById(key.InstanceId);
                navnode = CreateReportNavNode(report);
            }
            else if (key.ClassName == "REPORT_TEMPATE")
            {
                IECReportTemplate reportTemplate = ECReportServer.Instance.GetTemplateById(key.InstanceId);
                navnode = CreateReportTemplateNavNode(reportTemplate);
            }

            return navnode;
        }


        /// <summary>
        /// Returns the NavNode represented by the given moniker.
        /// </summary>
        /// <see cref="NavigationProvider.GetNodeByMoniker"/>
        /// <remarks>The NavnodeProvider uses the key of the instance to uniquely identify the node.
        /// The moniker ia a string in the form of "Reports?ClassName=REPORT_CATEGORY:InstanceID=GUID_STRING.</remarks>
        public override NavNode GetNodeByMoniker(RepositoryConnection connection, string moniker, IExtendedParameters extendedParameters)
        {
            if (connection == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            if (moniker == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("moniker"));

            ECReportConnectionProvider connectionProvider = new ECReportConnectionProvider();
            if (!ECReportConnectionProvider.SupportsConnection(connection))
                return null;

            if (connectionProvider.GetState(connection,null) != ConnectionState.Open)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new Bentley.ECSystem.Repository.ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier));

            string className;
            string id;

            // string "Reports?ClassName=REPORT_CATEGORY:InstanceID=GUID_STRING" 
            string[] parmString = moniker.Split(new char[] { '?' });

            // Parsing is purely positional. For "Reports?ClassName=REPORT:InstanceID=abc", the
            // text after '?' is "ClassName=REPORT:InstanceID=abc", and splitting on ':' gives
            // "ClassName=REPORT" and "InstanceID=abc". The moniker needs a '?', a ':' and an '='
            // in each segment, or the array indexing throws IndexOutOfRangeException.
            string[] paramList = parmString[1].Split(new char[] { ':' });

            // get CLassName
            className = paramList[0].Split(new char[] { '=' })[1];

            // Takes the text after the first '=' of the second segment, "abc" in the example. The
            // field names before the '=' are never checked.
            id = paramList[1].Split(new char[] { '=' })[1];

            // These class names match the ones GetMonikerByNode writes, so a moniker produced
            // there parses back to a node of the same kind. Any other class name returns null.
            if (className == "REPORT_CATEGORY")
            {
                return CreateReportCategoryNavNode(ECReportServer.Instance.GetCategoryById(id));
            }
            else if (className == "REPORT")
            {
                return CreateReportNavNode(ECReportServer.Instance.GetReportById(id));
            }
            else if (className == "REPORT_TEMPATE")
            {
                return CreateReportTemplateNavNode(ECReportServer.Instance.GetTemplateById(id));
            }
            
            return null;
        }

        /// <summary>
        /// <see cref="NavigationProvider.GetMonikerByNode"/>
        /// </summary>
        public override string GetMonikerByNode(RepositoryConnection connection, NavNode navNode, IExtendedParameters extendedParameters)
        {
            if (connection == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            if (navNode == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("navNode"));
            if (navNode.Key == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentException("Null key for navNode"));

            // Unlike GetChildren, this method checks the type system before the connection, so a
            // foreign node returns null even on a closed connection.
            if (navNode.Key.TypeSystem != TYPESYSTEM)
                return null;    // This nav node doesn't belong to our plug-in

            ECReportConnectionProvider connectionProvider = new ECReportConnectionProvider();
            if (!ECReportConnectionProvider.SupportsConnection(connection))
                return null;

            if (connectionProvider.GetState(connection,null) != ConnectionState.Open)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new Bentley.ECSystem.Repository.ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier));

            // The moniker is built from the instance the server returns for the key's id, not from
            // the node's ExtendedData. Its format is the one GetNodeByMoniker parses: a report
            // with id "abc" gives "Reports?ClassName=REPORT:InstanceID=abc".
            Bentley.ECSystem.ECTypedKey ecTypedKey = navNode.Key;

            if (ecTypedKey.ClassName == "REPORT_CATEGORY")
            {
                IECReportCategory reportCategory = ECReportServer.Instance.GetCategoryById(ecTypedKey.InstanceId);
                navNode=CreateReportCategoryNavNode(reportCategory);
                return "Reports?ClassName=REPORT_CATEGORY:InstanceID=" + reportCategory.Instance.InstanceId;
            }
            else if (ecTypedKey.ClassName == "REPORT")
            {
                IECReport report = ECReportServer.Instance.GetReportById(ecTypedKey.InstanceId);
                navNode=CreateReportNavNode(report);
                return "Reports?ClassName=REPORT:InstanceID=" + report.Instance.InstanceId;
            }
            else if (ecTypedKey.ClassName == "REPORT_TEMPATE")
            {
                IECReportTemplate reportTemplate = ECReportServer.Instance.GetTemplateById(ecTypedKey.InstanceId);
                navNode = CreateReportTemplateNavNode(reportTemplate);
                return "Reports?ClassName=REPORT_TEMPATE:InstanceID=" + reportTemplate.Instance.InstanceId;
            }

            // A node in this type system with an unrecognised class name gets an empty string,
            // whereas a foreign node gets null.
            return "";


        }

        /// Gets the parent node of a node.
        /// <see cref="NavigationProvider.GetParent"/>
        public override NavNode GetParent(RepositoryConnection connection, NavNode ecNavNode, IExtendedParameters extendedParameters)
        {
            if (connection == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            if (ecNavNode == null)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("ecNavNode"));

            // The type-system check comes before the connection checks here as well, so foreign
            // nodes return null without the connection state being queried.
            if (ecNavNode.Key.TypeSystem != TYPESYSTEM)
                return null;    // This node doesn't belong to our plug-in

            ECReportConnectionProvider connectionProvider = new ECReportConnectionProvider();
            if (!ECReportConnectionProvider.SupportsConnection(connection))
                return null;

            if (connectionProvider.GetState(connection,null) != ConnectionState.Open)
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new Bentley.ECSystem.Repository.ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier));

            NavNode parentNode = null;

            // reportCategory
            if (ecNavNode.Key.ClassName == "REPORT_CATEGORY")
            {
                // The category comes from ExtendedData. A root category, which has no
                // BaseCategory, has no parent and returns null.
                IECReportCategory reportCategory = GetReportCategoryObjectFromNavNode(ecNavNode);
                if (reportCategory.BaseCategory == null)
                {
                return null;
                }
                else
                {
                    return CreateReportCategoryNavNode(reportCategory.BaseCategory);
                }
            }

            // report
            if (ecNavNode.Key.ClassName == "REPORT")
            {
                IECReport report = GetReportObjectFromNavNode(ecNavNode);


                // A report's parent is its Category, rebuilt as a new node (which also rebuilds
                // that category's subtree to set HasChildren).
                return CreateReportCategoryNavNode(report.Category);
            }

            // report template
            if (ecNavNode.Key.ClassName == "REPORT_TEMPATE")
            {
                // A template's parent is the first report, in the server's Reports order, whose
                // SupportedTemplates contains a template with the same instance id. The inner
                // break leaves the template loop, and the parentNode check then leaves the report
                // loop; if no report lists the template, the result is null.
                foreach (IECReport report in ECReportServer.Instance.Reports)
                {
                    foreach (IECReportTemplate template in report.SupportedTemplates)
                    {
                        if (template.Instance.InstanceId == ecNavNode.Key.InstanceId)
                        {
                            parentNode=CreateReportNavNode(report);
                            break;
                        }
                    }

                    if (parentNode != null)
                        break;

                }
                return parentNode;
            }

            return null;
        }

        /// <summary>
        /// Returns the <see cref="ECPluginIdentifier"/> given a <see cref="Session"/>.
        /// </summary>
        /// <param name="session">An active session.</param>
        /// <returns>An ECPluginIdentifier which consists of the GUID for the plug-in, and the PluginDisplayName for the plugin.</returns>
        /// <seealso cref="ECPluginIdentifier"/>
        public override Bentley.ECSystem.ECPluginIdentifier GetECPluginIdentifier(Bentley.ECSystem.Session.ECSession session)
        {
            // LocalizedStrings.Culture must be set before PluginDisplayName is read, so the name
            // comes out in the session's UI culture. When the session is null, the thread's
            // current UI culture is used instead.
            if (session == null)
                LocalizedStrings.Culture = System.Globalization.CultureInfo.CurrentUICulture;
            else
                LocalizedStrings.Culture = session.UICulture;
            return new Bentley.ECSystem.ECPluginIdentifier(ECREPORT_PLUGINID, LocalizedStrings.PluginDisplayName);
        }



        #endregion NavigationProvider abstract/virtual method overrides

    }

}
