/*
 * Shows a collection of ECExchange queries as a tree in a user control and lets the user load,
 * create, edit, rename, describe and remove them, and link them as child or self-recursive
 * queries. Root queries become top-level nodes and child queries are nested under them
 * recursively, and each node keeps its query in Tag, so the selected node maps back to the model.
 * Most actions follow the same path: get a connection through GetConnection, which may raise
 * NeedsConnection, then open a dialog and change Queries. After that the tree is rebuilt or
 * patched, UpdateControlsState re-enables buttons and swaps context menus, and RaiseUpdated
 * notifies the host. While QueriesUpdated handlers run, a _raisingEvent flag makes RefreshContent
 * do nothing.
 */
#pragma warning disable 1591

namespace Bentley.ECExchangeApplication.Controls
    {
    using System.Drawing;
    using System;
    using System.Windows.Forms;
    using System.Collections.Generic;
    using System.IO;
    using System.Reflection;
    using System.Xml;
    using System.Diagnostics;
    using System.Globalization;
    using Bentley.EC.Controls;
    using Bentley.ECObjects.Schema;
    using Bentley.ECSystem.Extensibility;
    using Bentley.ECSystem.Repository;
    using Bentley.Serialization;
    using Bentley.Collections;
    using CE = Bentley.ECExchange;
    using EC = Bentley.EC.Persistence.Query;
    using EP = Bentley.EC.Persistence;
    using CECFG = Bentley.ECExchange.Configuration;

    /// <summary>
    /// Control that implements UI for editing and browsing queries.
    /// Client code that uses this control is expected to handle <see cref="QueriesUpdated"/> and <see cref="NeedsConnection"/> events
    /// </summary>
    public partial class QueryListControl : UserControl
        {
        /// <summary>
        /// True only while QueriesUpdated handlers run inside RaiseUpdated; RefreshContent checks
        /// it and skips rebuilding the tree during that time.
        /// </summary>
        private bool _raisingEvent;

        /// <summary>
        /// Connection used to read schemas and build queries; it may be null until the host sets
        /// it, usually from a NeedsConnection handler.
        /// </summary>
        private RepositoryConnection    _connection;
        /// <summary>
        /// Query collection shown in the tree; null disables adding and removes the tree's context
        /// menu.
        /// </summary>
        private CE.QueryCollection      _queries;
        /// <summary>
        /// Backing field for ECPluginID; the getter turns null into an empty string, so readers
        /// never see null.
        /// </summary>
        private string                  _ecPluginID;

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="QueryListControl" /> class.
        /// </summary>
        public QueryListControl ()
            {
            // Designer setup must run first because it creates imageList and treeView, which the
            // next lines use.
            InitializeComponent ();
            // Loads the embedded bitmap strip into imageList; the indexes 16 and 17 set by
            // SetImageIndex point into this list.
            UIHelper.LoadImages ( imageList, "Bentley.ECExchangeApplication.Controls.Resources.SessionIcons.bmp" );
            // Assigns the list to the tree again after loading, so node icons come from the loaded
            // images.
            treeView.ImageList = imageList;
            }

        #endregion

        #region Public properites

        /// <summary>
        /// Gets or sets the Id of ECPlugin (if any) that provides query customization functionality.
        /// </summary>
        /// <value>The Id of ECPlugin that is associated with this control.</value>
        public string ECPluginID
            {
            // Lazily replaces null with an empty string, so UpdateControlsState and
            // GetQueryBuilder compare against a non-null ID.
            get
                {
                if (_ecPluginID == null)
                    _ecPluginID = string.Empty;

                return _ecPluginID;
                }
            // Changing the plugin ID changes which buttons are enabled, so the control state is
            // recomputed right away.
            set
                {
                _ecPluginID = value;
                UpdateControlsState ();
                }
            }

        /// <summary>
        /// Gets or sets the EC connection. 
        /// </summary>
        /// <value>The EC connection.</value>
        public RepositoryConnection Connection
            {
            // Setting this does not validate queries; call ValidateQueries afterwards if the new
            // connection should be checked.
            get { return _connection; }
            set { _connection = value; }
            }

        /// <summary>
        /// Gets or sets the query collection.
        /// </summary>
        /// <remarks> Queries may have internal dependenices on each other, therefore it is important do add recursion and child queries via methods on this control, rather than modifying the returned query 
        /// collection directly.
        /// </remarks>
        /// <value>The query collection.</value>
        public CE.QueryCollection Queries
            {
            // Returns the live collection; code that adds child or recursive queries directly
            // bypasses the relationship setup done here.
            get
                {
                return _queries;
                }

            // Assigning the same collection instance does nothing; after changing its contents
            // from outside, call RefreshContent instead.
            set
                {
                // Reference comparison, so an equal but distinct collection still triggers a full
                // tree rebuild.
                if (Object.ReferenceEquals (_queries, value))
                    return;

                _queries = value;
                // If this runs inside a QueriesUpdated handler, the field still changes but the
                // tree is not rebuilt, because RefreshContent returns early.
                RefreshContent ();
                }
            }

        /// <summary>
        /// Reloads the queries from the Query collection. Call this method if the query collection is updated outside of this control.
        /// </summary>
        public void RefreshContent ()
            {
            // Prevents a host handler that reacts to QueriesUpdated from rebuilding the tree, and
            // clearing its selection, in the middle of an operation.
            if (_raisingEvent)
                return;

            // FillQueryList already calls UpdateControlsState, but the explicit call keeps the
            // state correct when Queries is null and the fill returns early.
            FillQueryList ();
            UpdateControlsState ();
            }

        /// <summary>
        /// Gets the selected query.
        /// </summary>
        /// <value>The selected query.</value>
        public CE.Query SelectedQuery
            {
            // Every node is built by CreateTreeNode with a CE.Query in Tag, so the cast holds for
            // all nodes this control creates.
            get
                {
                if (null != treeView.SelectedNode)
                    return (CE.Query) treeView.SelectedNode.Tag;

                return null;
                }
            }
        #endregion

        #region Event declarations
        /// <summary>
        /// Occurs when the queries are updated (new query is added, query is removed etc).
        /// </summary>
        public event EventHandler QueriesUpdated;

        /// <summary>
        /// Occurs when repository connection is needed.
        /// </summary>
        public event EventHandler NeedsConnection;
        #endregion

        #region Private helper methods

        /// <summary>
        /// Validates the queries against the persistence schema retrieved from the current connection. If a query has error, asks the user if the invalid query should be deleted. 
        /// </summary>
        /// <remarks> This method should be called if <see cref="Connection"/> is set manually</remarks>
        public void ValidateQueries ()
            {
            // Passes no target connection, so queries are checked only against Connection.
            ValidateQueries ( null );
            }

        /// <summary>
        /// Validates the queries against the persistence schema retrieved from the selected connection. 
        /// If a query has error, asks the user if the invalid query should be deleted. 
        /// </summary>
        /// <param name="targetConnection">Connection to be used in addition to <see cref="Connection"/> if validating a move operation.</param>
        public void ValidateQueries (RepositoryConnection targetConnection)
            {
            // Does nothing without a connection or when there are no queries to check.
            if (null == _connection || null == Queries || Queries.Count <= 0)
                return;

            List<CE.Query> invalidQueries = new List<CE.Query> ();
            List<String> invalidQueryMessages = new List<string> ();

            // Each query is validated separately; a failure is recorded with its message and does
            // not stop the loop.
            foreach (CE.Query query in Queries)
                {
                try
                    {
                    query.ValidateAgainstConnections (_connection, targetConnection);
                    }
                catch (Exception ex)
                    {
                    invalidQueries.Add (query);
                    invalidQueryMessages.Add (ex.Message);
                    }
                }

            // Joins the messages into one indented block; for messages A and B the text is a
            // newline, then two spaces and A, a newline, two spaces and B, and a final newline.
            if (invalidQueries.Count > 0)
                {
                String errors = "\n";
                for (Int32 i = 0; i < invalidQueryMessages.Count; ++i)
                    {
                    errors += "  " + invalidQueryMessages[i] + "\n";
                    }

                // Only a Yes answer deletes anything; with No, the invalid queries stay in the
                // collection unchanged.
                if (DialogResult.Yes == MessageBox.Show (String.Format (CultureInfo.InvariantCulture, LocalizedStrings.ThereAreOneOrMoreIssuesWithExistingQueries0DoYouWantToDeleteThem, errors), Application.ProductName,
                    MessageBoxButtons.YesNo, MessageBoxIcon.Warning))
                    {
                    foreach (CE.Query q in invalidQueries)
                        {
                        // Checked by name because an earlier pass may already have removed this
                        // query as a child of another invalid query.
                        if (Queries.Contains (q.Name))
                            {
                            // The invalid query is removed together with the queries
                            // GetChildQueries(true) returns, so no child is left pointing at a
                            // missing parent.
                            List<CE.Query> queryList = new List<CE.Query> ( q.GetChildQueries ( true ) );
                            queryList.Add ( q );
                            foreach ( CE.Query qry in queryList )
                                {
                                Queries.Remove ( qry.Name );
                                }
                            }
                        }

                    // The tree is rebuilt before the event is raised; while RaiseUpdated runs,
                    // _raisingEvent would make RefreshContent return early.
                    RefreshContent ();
                    RaiseUpdated ();
                    }
                }
            }

        /// <summary>
        /// Fills the query list view with items from the query collection.
        /// </summary>
        private void FillQueryList ()
            {
            // Clearing the selection first means any earlier selection is lost; callers that need
            // it back, such as EditQuery, find the node again by name afterwards.
            treeView.SelectedNode = null;
            treeView.Nodes.Clear ();

            if (null == Queries)
                return;

            // Only root queries are added at the top level; their children are attached by the
            // recursive PopulateChildQueries.
            foreach (CE.Query query in Queries.GetRootQueries ())
                {
                TreeNode node = CreateTreeNode ( query );
                treeView.Nodes.Add ( node );
                PopulateChildQueries ( node, query );
                }
            // All levels are expanded so newly built child nodes are visible at once.
            treeView.ExpandAll();
            UpdateControlsState ();
            }

        /// <summary>
        /// Depth-first: each child node is added under its parent and then filled with its own
        /// children before the next sibling.
        /// </summary>
        private static void PopulateChildQueries (TreeNode parentNode, CE.Query parentQuery)
            {
            foreach (CE.Query query in parentQuery.GetChildQueries ())
                {
                TreeNode node = CreateTreeNode ( query );
                parentNode.Nodes.Add ( node );
                PopulateChildQueries ( node, query );
                }
            }

        private static TreeNode CreateTreeNode (CE.Query query)
            {
            // Node Name is set to the query name so that Nodes.Find(name, true) in EditQuery can
            // locate the node after a rebuild.
            TreeNode node = new TreeNode ( query.Name );
            node.Name = query.Name;
            node.ToolTipText = query.Description;
            // Tag holds the query itself; SelectedQuery and SetImageIndex read it back from here.
            node.Tag = query;
            SetImageIndex ( node );
            return node;
            }

        private static void SetImageIndex (TreeNode queryNode)
            {
            CE.Query query = (CE.Query) queryNode.Tag;
            // Recursive queries get index 17 and all others get 16; this is called again whenever
            // recursion is added or removed so the icon follows the flag.
            Int32 imageIndex = ( query.IsRecursive ) ? 17 : 16;

            queryNode.ImageIndex = imageIndex;
            queryNode.SelectedImageIndex = imageIndex;
            }

        /// <summary>
        /// Adds to the collection through the naming dialog and then rebuilds the whole tree;
        /// returns null if the user cancelled the dialog.
        /// </summary>
        private CE.Query AddQuery (EC.ECQuery ecQuery, String suggestedName, Boolean allowReplace)
            {
            if ( ecQuery == null )
                throw new ArgumentNullException ( "ecQuery" );
            CE.Query query = AddQueryToList ( Queries, ecQuery, suggestedName, allowReplace );
            FillQueryList ();
            return query;
            }

        /// <summary>
        /// Static and does not touch the tree, so AddChildQuery can use it and add a single node
        /// itself.
        /// </summary>
        private static CE.Query AddQueryToList (CE.QueryCollection queries, EC.ECQuery ecQuery, String suggestedName, Boolean allowReplace)
            {
            // Make sure we have a unique query name first
            String uniqueName = string.IsNullOrEmpty ( suggestedName ) ? LocalizedStrings.Query : suggestedName;
            // If the base name is taken, the counter starts at 1 and is pre-incremented, so the
            // first candidate tried is the base plus 2, then 3, and so on; with Query and Query2
            // taken the suggestion becomes Query3.
            String candidateName = uniqueName;

            if (queries.Contains(candidateName))
                {
                for (Int32 c = 1; queries.Contains ( candidateName ); )
                    candidateName = uniqueName + ( ++c ).ToString();
                }
            uniqueName = candidateName;

            // The dialog starts with the unique suggestion, but the user may type any name, so the
            // result is checked again.
            using (DefineNameDialog dlg = new DefineNameDialog(LocalizedStrings.Query, uniqueName))
                {
                // The dialog is shown again after each rejected name; only Cancel (any result
                // other than OK) leaves the loop and returns null.
                while ( DialogResult.OK == dlg.ShowDialog () )
                    {
                    // user entered and accepted suggested name - check if it's unique
                    candidateName = dlg.ItemName;

                    // A duplicate name is rejected unless replacing is allowed and the user
                    // confirms; all current callers pass false, so duplicates always bring back
                    // the dialog.
                    if (queries.Contains(candidateName))
                        {
                        // entered name not unique - show error / replace box
                        if (!allowReplace || DialogResult.Yes != UIHelper.ShowQuestion(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.QueryWithSpecifiedName0AlreadyExists, candidateName) + " " + LocalizedStrings.DoYouWantToReplaceIt))
                            {
                            UIHelper.ShowError(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.QueryWithSpecifiedName0AlreadyExists, candidateName));
                            continue;
                            }

                        // On a confirmed replace, the existing query of that name is removed
                        // before the new one is added.
                        queries.Remove(candidateName);
                        }

                    // New queries start with an empty description and no relationship; callers add
                    // relationships afterwards.
                    CE.Query customQuery = new CE.Query(candidateName, String.Empty, ecQuery);
                    queries.Add ( customQuery );
                    return customQuery;
                    }
                return null;
                }
            }

        private static ICustomQueryBuilder GetQueryBuilder (String ecPluginID)
            {
            // Looks through all registered ICustomQueryBuilder implementations and returns the
            // first whose plugin ID matches exactly; null if none match or none are registered.
            ICustomQueryBuilder[] queryBuilders = (ICustomQueryBuilder[])ExtensionDirectory.GetSharedImplementationsOf ( typeof ( ICustomQueryBuilder ) );
            if (queryBuilders != null)
                {
                foreach (ICustomQueryBuilder queryBuilder in queryBuilders)
                    {
                    if (queryBuilder.ECPluginID == ecPluginID)
                        return queryBuilder;
                    }
                }

            return null;
            }

        private EC.ECQuery BuildCustomQuery (ICustomQueryBuilder queryBuilder)
            {
            // Builders that need no connection are called with null, and their exceptions are not
            // caught here; they go up to the caller.
            if ( ! queryBuilder.RequiresConnection )
                {
                return queryBuilder.BuildQuery ( null );
                }

            // Only builders that need a connection trigger GetConnection, which can raise
            // NeedsConnection; returns null if the host still provides none.
            RepositoryConnection connection = GetConnection ();
            if (null == connection)
                return null;

            EC.ECQuery ecQuery = null;
            try
                {
                ecQuery = queryBuilder.BuildQuery(connection);
                }
            catch (Exception ex)
                {
                // Errors from a connected build are shown to the user and the method returns null,
                // so the caller adds nothing.
                UIHelper.ShowError ( LocalizedStrings.AnErrorOccuredWhileGeneratingQuery + " " + ex.Message );
                }
            return ecQuery;
            }

        private static EC.ECQuery BuildGenericQuery (RepositoryConnection repositoryConnection, EC.ECQuery initialQuery, IECClass[] allowedClasses)
            {

            try
                {
                QueryForm form2;
                // The allowed-class limit is applied only when an initial query is given; a
                // brand-new query uses the unrestricted form.
                if (null != initialQuery)
                    {
                    if (null != allowedClasses)
                        form2 = new QueryForm ( repositoryConnection, initialQuery, allowedClasses );
                    else
                        form2 = new QueryForm ( repositoryConnection, initialQuery );
                    }
                else
                    {
                    form2 = new QueryForm ( repositoryConnection );
                    }

                using (form2)
                    {
                    form2.StartPosition = FormStartPosition.CenterParent;

                    // Only OK returns the form's query; any other result, or any exception while
                    // building or showing the form, returns null.
                    if (DialogResult.OK == form2.ShowDialog())
                        {
                        return form2.Query;
                        }
                    }
                return null;
                }
            catch (Exception ex)
                {
                UIHelper.ShowError ( LocalizedStrings.AnErrorOccuredWhileGeneratingQuery + " " + ex.Message );
                }
            return null;
            }

        private void EditQuery ()
            {
            // Editing needs both a selection and a connection; either missing ends the method
            // quietly.
            if (null == SelectedQuery)
                return;

            RepositoryConnection connection = GetConnection ();
            if (null == connection)
                return;

            // The schema context from the persistence service for this connection is what lets the
            // stored query text be deserialized into an ECQuery.
            IExtendedParameters schemaContext = ExtendedParameters.Create();
            EC.QueryDeserializationSchemaContext.SetIn(schemaContext, EP.PersistenceServiceFactory.GetService().GetSchemaContext(connection));
            EC.ECQuery ecQuery;
            try
                {
                ecQuery = SelectedQuery.GetECQuery(schemaContext);
                }
            catch (Exception ex)
                {
                // A query that cannot be deserialized is reported and left unchanged.
                UIHelper.ShowError ( ex.Message );
                return;
                }

            // see if we need to make a recursive query
            EC.ECQuery newQuery;

            List<IECClass> allowedClasses = null;
            // A non-recursive related query is a child query; the user may refine it but may only
            // pick from the classes it already uses.
            if (false == SelectedQuery.IsRecursive && SelectedQuery.IsRelated)
                {
                allowedClasses = new List<IECClass>(ecQuery.Classes);
                }

            if (null != (newQuery = BuildGenericQuery(connection, ecQuery, (null != allowedClasses) ? allowedClasses.ToArray() : null)))
                {
                CE.Query source = SelectedQuery;
                // The edited query is a new object with the old name and description; any parent
                // relationship, recursion level included, is copied across from the source.
                CE.Query newCustomQuery = new CE.Query(source.Name, source.Description, newQuery);
                if (null != source.RelatedToQuery)
                    newCustomQuery.AddRelationship(source.RelatedToQuery, source.RelatedQueryRelationship, source.RelatedQuerySchema, source.RelatedQueryDirection, source.RelatedQueryTargetClass, source.MaxRecursionLevel);

                // Replaced at the same index so the query's position in the collection does not
                // change.
                Int32 index = Queries.IndexOf(source.Name);
                Queries.Remove (source.Name);
                Queries.Insert(index, newCustomQuery);

                // Checks whether the change breaks the relationships of this query or its
                // children; the user may resolve the problems or cancel.
                if (ResolveDependentQueriesErrors(newCustomQuery, schemaContext))
                    {
                    treeView.SelectedNode.Tag = newCustomQuery;

                    FillQueryList ();

                    // FillQueryList clears the selection, so the node is found again by the query
                    // name, searching all levels, and selected only if exactly one node matches.
                    TreeNode[] nodes = treeView.Nodes.Find ( newCustomQuery.Name, true );

                    if (nodes.Length == 1)
                        treeView.SelectedNode = nodes[0];

                    // After the edit, polymorphism settings are aligned between this query and its
                    // related classes; for a child query, the parent found by RelatedToQuery is
                    // also aligned with it.
                    newCustomQuery.SynchronizeRelatedClassesPolymorphism ( schemaContext );

                    if (false == newCustomQuery.IsRecursive && null != newCustomQuery.RelatedToQuery)
                        Queries[newCustomQuery.RelatedToQuery].SynchronizeRelatedClassPolymorphism(newCustomQuery, schemaContext);

                    RaiseUpdated ();
                    }
                else
                    {
                    // On cancel or failure the new object is taken out and the original query goes
                    // back at its old index, so the collection is as before.
                    Queries.Remove(newCustomQuery.Name);
                    Queries.Insert(index, source);
                    }

                UpdateControlsState ();
                }
            }

        private void LoadQuery ()
            {
            // Loading needs a connection because deserializing the file needs that connection's
            // schema context.
            RepositoryConnection connection = GetConnection ();
            if (null == connection)
                return;

            using (OpenFileDialog dlg = new OpenFileDialog ())
                {
                dlg.Multiselect = false;
                // Lists files ending in .ecquery.xml first, with all files as a second choice.
                dlg.Filter = "(*.ecquery.xml)|*.ecquery.xml|(*.*)|*.*";
                if (DialogResult.OK == dlg.ShowDialog (this))
                    {
                    try
                        {
                        EC.ECQuery ecQuery;
                        using (FileStream fs = new FileStream(dlg.FileName, FileMode.Open, FileAccess.Read, FileShare.Read))
                            {
                            IExtendedParameters schemaContext = ExtendedParameters.Create();
                            EC.QueryDeserializationSchemaContext.SetIn(schemaContext, EP.PersistenceServiceFactory.GetService().GetSchemaContext(connection));
                            fs.Position = 0;
                            XmlTextReader xmlReader = new XmlTextReader ( fs );
                            // With XmlResolver cleared, external entities or DTDs referenced by
                            // the file are not fetched.
                            xmlReader.XmlResolver = null;
                            // If the file holds a different serialized type, the as cast gives
                            // null and nothing is added.
                            ecQuery = DynamicXmlSerializer.Deserialize(xmlReader, schemaContext) as EC.ECQuery;
                            }
                        // create a custom query that has that ecQuery
                        if (null != ecQuery)
                            {
                            // get query name from the file
                            String name = Path.GetFileNameWithoutExtension(dlg.FileName);

                            // sutract extra extension (.ecquery)
                            if (name.EndsWith(".ecquery", StringComparison.Ordinal))
                                name = Path.GetFileNameWithoutExtension(name);

                            // The name comes from the file: Pipes.ecquery.xml becomes
                            // Pipes.ecquery after the first strip and Pipes after the second,
                            // while a.xml gives a; the user can still change it in the naming
                            // dialog.
                            AddQuery(ecQuery, name, false );
                            RaiseUpdated();
                            }
                        }
                    catch (Exception exX)
                        {
                        // Any failure while reading, deserializing or adding the query is reported
                        // as a failure to open it.
                        UIHelper.ShowError(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.FailedToOpenQuery0, exX.Message));
                        }
                    }
                }
            }

        private void ViewQuery ()
            {
            if (null != SelectedQuery)
                {
                // The dialog is created inside try so that errors from setting the XML or showing
                // it are reported, and the finally block disposes it either way.
                QueryXmlViewDialog dlg = null;
                try
                    {
                    dlg = new QueryXmlViewDialog ();
                    dlg.QueryXML = SelectedQuery.ECQueryString;
                    dlg.ShowDialog ( this );
                    }
                catch (Exception ex)
                    {
                    UIHelper.ShowError ( ex.Message );
                    }
                finally
                    {
                    if (null != dlg)
                        dlg.Dispose ();
                    }
                }
            }

        private void CreateCustomQuery ()
            {
            // GetQueryBuilder returns null when no builder matches; the menu item that leads here
            // is enabled only when PrepareAddNewContextMenu found a builder.
            EC.ECQuery ecQuery = BuildCustomQuery ( GetQueryBuilder ( this.ECPluginID ) );
            if (null != ecQuery)
                {
                // A null suggested name makes AddQueryToList start from the default localized
                // name.
                AddQuery ( ecQuery, null, false );
                RaiseUpdated ();
                }
            }

        private void CreateGenericQuery ()
            {
            RepositoryConnection connection = GetConnection ();
            if (null == connection)
                return;

            EC.ECQuery ecQuery = null;
            if (null != (ecQuery = BuildGenericQuery(connection, null, null)))
                {
                // The suggested name is the class name of the first search class, for example
                // Pipe, or Pipe2 if a query named Pipe exists.
                AddQuery(ecQuery, ecQuery.SearchClasses[0].Class.Name, false);
                RaiseUpdated ();
                }
            }

        private void EditQueryProperties ()
            {
            // The icon is optional; if loading fails, the failure is only traced and the dialog
            // receives a null bitmap.
            Bitmap bmp = null;
            try
                {
                Assembly assem = Assembly.GetExecutingAssembly ();
                bmp = new Bitmap ( assem.GetManifestResourceStream ( "Bentley.ECExchangeApplication.Controls.Resources.QueryIcon.png" ) );
                // Uses the colour of the top-left pixel as the transparent colour, so the image
                // background disappears.
                bmp.MakeTransparent ( bmp.GetPixel ( 0, 0 ) );
                }
            catch (Exception ex)
                {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                }
           
            // No null check on SelectedQuery: the buttons and menu items that call this are
            // enabled only when a query is selected.
            using (PropertiesDialog propDialog = new PropertiesDialog(SelectedQuery.Name, SelectedQuery.Description, bmp))
                {

                if (DialogResult.OK == propDialog.ShowDialog ())
                    {
                    // Only the description is taken from the dialog; the node tooltip is updated
                    // too so the tree matches the query without a rebuild.
                    SelectedQuery.Description = propDialog.ItemDescription;
                    treeView.SelectedNode.ToolTipText = propDialog.ItemDescription;
                    RaiseUpdated ();
                    }
                }
            }

        private void AddChildQuery (Boolean createRecursive)
            {
            // Recursion can be added only to a query that is neither recursive nor related; a
            // plain child can be added to any selected query.
            if (null == SelectedQuery || ( createRecursive && ( SelectedQuery.IsRecursive || SelectedQuery.IsRelated )))
                return;

            RepositoryConnection connection = GetConnection ();
            if (null == connection)
                return;

            try
                {
                // The wait cursor is shown only while the schema context is fetched and is
                // restored in finally even if that fetch throws.
                Cursor cursor = Cursor.Current;
                Cursor.Current = Cursors.WaitCursor;

                IExtendedParameters schemaContext = ExtendedParameters.Create();
                try
                    {
                    EC.QueryDeserializationSchemaContext.SetIn(schemaContext, EP.PersistenceServiceFactory.GetService().GetSchemaContext(connection));
                    }
                finally
                    {
                    Cursor.Current = cursor;
                    }

                // figure out which classes does the parent query depend on
                using (AddChildQueryForm dlg = new AddChildQueryForm())
                    {
                    dlg.AddRecursion = createRecursive;
                    // Recursion offers entry points for a relationship back to the same query;
                    // otherwise the entry points are those usable by a new child.
                    dlg.EntryPoints = ( createRecursive ) ? SelectedQuery.FindRecursionEntryPoints ( schemaContext ) : SelectedQuery.FindChildQueryEntryPoints ( schemaContext );

                    // Entry points already used by existing children, and by the query's own
                    // recursion if it has one, are passed to the dialog.
                    List<CE.Query> queryList = SelectedQuery.GetChildQueries();
                    if (SelectedQuery.IsRecursive)
                        queryList.Add ( SelectedQuery );
                    dlg.UsedEntryPoints = QueryUtility.FindUsedEntryPoins(dlg.EntryPoints, queryList);

                    if ( DialogResult.Cancel == dlg.ShowDialog())
                        return;

                    if (createRecursive)
                        {
                        // Recursion is a relationship from the query to itself by its own name, so
                        // no new query is created; only the node icon changes.
                        SelectedQuery.AddRelationship ( SelectedQuery.Name, dlg.SelectedEntryPoint );
                        SetImageIndex ( treeView.SelectedNode );
                        RaiseUpdated ();
                        UpdateControlsState ();
                        }
                    else
                        {
                        // A simple child query is generated from the chosen entry point, then the
                        // user refines it in the query form, limited to its first search class.
                        EC.ECQuery ecQuery = QueryUtility.GreateSimpleChildQuery(connection, dlg.SelectedEntryPoint);

                        EC.ECQuery custom1 = null;
                        if (null != (custom1 = BuildGenericQuery(connection, ecQuery, new IECClass[] {ecQuery.SearchClasses[0].Class})))
                            {
                            // Added through the static helper so the tree is not rebuilt; the new
                            // node is attached by hand under the selected parent instead.
                            CE.Query cxChild = AddQueryToList ( Queries, custom1, custom1.SearchClasses[0].Class.Name, false );
                            if (null != cxChild)
                                {
                                // The relationship is set only after the query is in the
                                // collection; it links the child to the parent by name through the
                                // chosen entry point.
                                cxChild.AddRelationship ( SelectedQuery.Name, dlg.SelectedEntryPoint );
                                SelectedQuery.SynchronizeRelatedClassPolymorphism(cxChild, schemaContext);
                                TreeNode newNode = CreateTreeNode ( cxChild );
                                treeView.SelectedNode.Nodes.Add ( newNode );
                                treeView.SelectedNode.Expand ();
                                // Selecting the new node fires AfterSelect, so the control state
                                // follows the child before the explicit update below.
                                treeView.SelectedNode = newNode;
                                RaiseUpdated ();
                                UpdateControlsState ();
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                // Any failure while building the child or recursion is shown as a message and the
                // tree is left as it was.
                UIHelper.ShowError (ex.Message);
                }
            }

        private void RemoveQuery ()
            {
            if (null == SelectedQuery)
                return;

            // When the query has children, as listed by GetChildQueries(true), the user chooses
            // among deleting them too, keeping them, or cancelling.
            List<CE.Query> queryList = SelectedQuery.GetChildQueries ( true );
            if (queryList.Count > 0)
                {
                DialogResult usr = UIHelper.ShowQuestion (String.Format(CultureInfo.InvariantCulture, LocalizedStrings.SelectedQuery0Has1ChildQueriesDoYouWantToDeleteThemToo, SelectedQuery.Name, queryList.Count), MessageBoxButtons.YesNoCancel );
                if (DialogResult.Yes == usr)
                    {
                    // Yes: the selected query is deleted together with all listed children.
                    queryList.Add ( SelectedQuery );
                    foreach (CE.Query query in queryList)
                        Queries.Remove(query);
                    }
                else if (DialogResult.No == usr)
                    {
                    // No: direct children lose their relationship to the query being deleted, so
                    // they remain in the collection without that parent.
                    foreach (CE.Query query in SelectedQuery.GetChildQueries())
                        {
                        query.RemoveRelationship ();
                        }
                    Queries.Remove(SelectedQuery.Name);
                    }
                else
                    return;
                }
            else if (DialogResult.Yes == UIHelper.ShowQuestion(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.AreYouSureYouWantToDeleteQuery0, SelectedQuery.Name)))
                {
                // A query without children is deleted only after a Yes confirmation.
                Queries.Remove(SelectedQuery.Name);
                }
            else
                return;

            // Reached only after something was deleted; every cancel path returned earlier without
            // raising an event.
            FillQueryList ();
            UpdateControlsState ();
            RaiseUpdated ();
            }

        private void RemoveRecursion ()
            {
            // Ignores queries that have no recursion; the menu shows this item only for recursive
            // queries.
            if (null == SelectedQuery || false == SelectedQuery.IsRecursive)
                return;

            // Removing the relationship clears the recursion, and the icon is reset to match.
            SelectedQuery.RemoveRelationship ();
            SetImageIndex ( treeView.SelectedNode );
            RaiseUpdated ();
            UpdateControlsState ();
            }

        private Boolean ResolveDependentQueriesErrors (CE.Query newQuery, IExtendedParameters schemaContext)
            {
            // make a list of queries that would break if we change the selected query...
            List<CE.Query> brokenQueries = new List<CE.Query> ();

            // A recursive query's relationship to itself is checked first, because an edit can
            // invalidate its own recursion.
            if (newQuery.IsRecursive )
                {
                try {
                    newQuery.ValidateRelationship ( schemaContext );
                    } catch {
                        brokenQueries.Add ( newQuery );
                }
                }

            // Only direct children are checked; each one whose relationship fails against the new
            // query is added to the list.
            foreach (CE.Query childQuery in newQuery.GetChildQueries ())
                {
                try {
                    childQuery.ValidateRelationship ( schemaContext );
                } catch {
                    brokenQueries.Add ( childQuery );
                }
                }

            // Nothing is broken, so the edit can go ahead without asking the user.
            if (brokenQueries.Count == 0)
                return true;

            try {
                using (QueryErrorResolutionForm form = new QueryErrorResolutionForm())
                    {
                    form.BrokenQueries = brokenQueries;
                    form.ParentQuery = newQuery;
                    // Cancel returns false, and EditQuery then puts the original query back.
                    if ( DialogResult.Cancel == form.ShowDialog())
                        {
                        return false;
                        }

                    // do what the user asked us to do...
                    foreach (KeyValuePair<String, QueryErrorResolution> pair in form.Resolutions)
                        {
                        // Resolutions are keyed by query name and looked up in the live
                        // collection.
                        CE.Query query = Queries[pair.Key];
                        if (QueryErrorResolution.RemoveDependency == pair.Value)
                            {
                            // remove relationship
                            query.RemoveRelationship();
                            }
                        else if (QueryErrorResolution.RemoveQuery == pair.Value)
                            {
                            // remove query
                            List<CE.Query> removedQueries = new List<CE.Query> ();
                            // Removing a query also removes the queries its GetChildQueries(true)
                            // returns, so no child is left pointing at it.
                            removedQueries.Add ( query );
                            removedQueries.AddRange ( query.GetChildQueries ( true ) );
                            foreach (CE.Query removedQuery in removedQueries)
                                {
                                Queries.Remove(removedQuery);
                                }
                            }
                        }
                    // Resolution values other than the two handled here change nothing but still
                    // count as resolved.
                    return true;
                    }
                } catch (Exception) {}

            // Any exception while showing the form or applying resolutions gives false, which
            // makes the edit roll back.
            return false;
            }

        private RepositoryConnection GetConnection ()
            {
            // When no connection is set, the host is asked through NeedsConnection and may set
            // Connection from its handler; the value after that is returned, which may still be
            // null.
            if (null == Connection)
                {
                if (null != NeedsConnection)
                    NeedsConnection ( this, EventArgs.Empty );
                }

            return Connection;
            }

        /// <summary>
        /// Updates the state of the controls.
        /// </summary>
        private void UpdateControlsState ()
            {
            // A plugin info object is created only for a non-empty ID; an empty ID leaves
            // available false, disabling add child, edit and recursion.
            CECFG.ECPluginInfo ecPlugBase = ( false == string.IsNullOrEmpty ( ECPluginID ) ) ? new CECFG.ECPluginInfo ( ECPluginID ) : null;

            Boolean available = ( null != ecPlugBase && ecPlugBase.IsAvailable );

            // Add child and edit need a selected query and an available plugin; remove and
            // properties need only a selection.
            buttonAddChild.Enabled = miAddChild.Enabled = ( null == SelectedQuery ) ? false : available;
            buttonAddQuery.Enabled = ( null != Queries );
            buttonEdit.Enabled = miEdit.Enabled = ( null == SelectedQuery ) ? false : available;
            buttonRemoveQuery.Enabled = miRemove.Enabled = ( null != SelectedQuery );
            buttonProperties.Enabled = miProperites.Enabled = ( null != SelectedQuery );
            // Recursion can be added only to a selected query that is neither related nor already
            // recursive, the same rule AddChildQuery checks.
            buttonAddRecursion.Enabled = miAddRecursion.Enabled = available && null != SelectedQuery && false == SelectedQuery.IsRelated && false == SelectedQuery.IsRecursive;

            if (null != Queries)
                {
                // With no selection the tree offers the add-new menu; with a selection it offers
                // the per-query menu, with recursion items set for that query.
                if (null == treeView.SelectedNode)
                    {
                    PrepareAddNewContextMenu ();
                    treeView.ContextMenuStrip = contextMenuAddNew;
                    }
                else
                    {
                    PrepareRecursionMenuItems ();
                    treeView.ContextMenuStrip = contextMenuQuery;
                    }
                }
            else
                {
                // Without a collection there is nothing to add to or act on, so the tree has no
                // context menu.
                treeView.ContextMenuStrip = null;
                }
            }

        /// <summary>
        /// Raises the <see cref="QueriesUpdated"/> event.
        /// </summary>
        private void RaiseUpdated ()
            {
            if (null != QueriesUpdated)
                {
                // The flag is set only while handlers run and is cleared in finally, so a throwing
                // handler cannot leave RefreshContent blocked.
                _raisingEvent = true;

                try
                    {
                    QueriesUpdated ( this, EventArgs.Empty );
                    }
                finally
                    {
                    _raisingEvent = false;
                    }
                }
            }

        private void PrepareAddNewContextMenu ()
            {
            try
                {
                // Both items start disabled so they stay off when the plugin is missing,
                // unavailable, or the check throws before enabling them.
                miCreateGeneric.Enabled = false;
                miCreateCustom.Enabled = false;

                CECFG.ECPluginInfo ecPlugBase = ( false == string.IsNullOrEmpty ( ECPluginID ) ) ? new CECFG.ECPluginInfo ( ECPluginID ) : null;
                if (null != ecPlugBase && ecPlugBase.IsAvailable)
                    {
                    miCreateGeneric.Enabled = true;
                    // Generic creation needs only an available plugin; custom creation also needs
                    // a registered builder with the same plugin ID.
                    miCreateCustom.Enabled = ( null != QueryListControl.GetQueryBuilder ( this.ECPluginID ) );
                    }
                }
            catch (Exception) {}
            }

        private void PrepareRecursionMenuItems ()
            {
            // Expects a selected query; UpdateControlsState calls it only when a node is selected.
            miAddRecursion.Visible = ( false == SelectedQuery.IsRecursive && false == SelectedQuery.IsRelated );
            miRemoveRecursion.Visible = ( true == SelectedQuery.IsRecursive );
            // The separator shows whenever either recursion item is visible, so the menu never
            // shows it with nothing beside it.
            miRecursionSeparator.Visible = ( ( false == SelectedQuery.IsRecursive && false == SelectedQuery.IsRelated ) || SelectedQuery.IsRecursive );
            }
        #endregion

        #region Event handlers

        private void buttonAddQuery_Click ( object sender, EventArgs e )
            {
            PrepareAddNewContextMenu ();
            Point p = this.buttonAddQuery.Location;
            // Opens the add-new menu at the button's right edge, level with its top; a button at
            // (10, 40) with width 75 opens the menu at (85, 40).
            Point pt = new Point ( p.X + this.buttonAddQuery.Width, this.buttonAddQuery.Location.Y );
            contextMenuAddNew.Show ( this, pt );
            }

        private void buttonRemoveQuery_Click ( object sender, EventArgs e )
            {
            RemoveQuery();
            }

        private void menuItemLoad_Click ( object sender, EventArgs e )
            {
            LoadQuery ();
            }

        private void menuItemCreateCustom_Click ( object sender, EventArgs e )
            {
            CreateCustomQuery ();
            }

        private void menuItemCreateGeneric_Click ( object sender, EventArgs e )
            {
            CreateGenericQuery ();
            }

        private void buttonEdit_Click ( object sender, EventArgs e )
            {
            EditQuery ();
            }

        private void buttonProperties_Click ( object sender, EventArgs e )
            {
            EditQueryProperties ();
            }

        private void treeView_AfterSelect ( object sender, TreeViewEventArgs e )
            {
            UpdateControlsState ();
            }

        private void treeView_AfterLabelEdit ( object sender, NodeLabelEditEventArgs e )
            {
            // A null label, as when an edit is cancelled, or an empty one is refused and the node
            // text reverts.
            if (!String.IsNullOrEmpty  (e.Label))
                {
                try
                    {
                    // The query name setter may throw, for example on a name it rejects; the error
                    // is shown and the edit is cancelled so the node keeps the old text.
                    SelectedQuery.Name = e.Label;
                    RaiseUpdated ();
                    }
                    catch (Exception ex)
                    {
                    UIHelper.ShowError(ex.Message);
                    e.CancelEdit = true;
                    }
                }
            else
                e.CancelEdit = true;
            }

        private void buttonAddChild_Click ( object sender, EventArgs e )
            {
            AddChildQuery ( false );
            }

        private void buttonAddRecursion_Click ( object sender, EventArgs e )
            {
            AddChildQuery ( true );
            }

        private void treeView_MouseDown ( object sender, MouseEventArgs e )
            {
            TreeNode node = treeView.GetNodeAt ( e.Location );
            if (null != node)
                {
                // Left clicks are left to the tree's own selection handling; for other buttons the
                // clicked node is selected first so the query menu and its items refer to it.
                if (MouseButtons.Left != e.Button)
                    {
                    if (node != treeView.SelectedNode)
                        {
                        treeView.SelectedNode = node;
                        UpdateControlsState ();
                        }
                    }
                }
            else
                {
                // remove selection
                treeView.SelectedNode = null;
                // Clicking empty space clears the selection, which switches the context menu to
                // the add-new menu.
                UpdateControlsState ();
                }
            }

        private void miAddChild_Click ( object sender, EventArgs e )
            {
            AddChildQuery ( false );
            }

        private void miEdit_Click ( object sender, EventArgs e )
            {
            EditQuery ();
            }

        private void miProperites_Click ( object sender, EventArgs e )
            {
            EditQueryProperties ();
            }

        private void miViewXML_Click ( object sender, EventArgs e )
            {
            ViewQuery ();
            }

        private void miRemove_Click ( object sender, EventArgs e )
            {
            RemoveQuery ();
            }

        private void treeView_KeyDown ( object sender, KeyEventArgs e )
            {
            // Delete removes the selected query through the same confirmations as the remove
            // button; with nothing selected RemoveQuery returns at once.
            if (Keys.Delete == e.KeyCode)
                RemoveQuery ();
            }

        private void miRemoveRecursion_Click ( object sender, EventArgs e )
            {
            RemoveRecursion ();
            }

        private void miAddRecursion_Click ( object sender, EventArgs e )
            {
            AddChildQuery ( true );
            }

        private void miRename_Click ( object sender, EventArgs e )
            {
            // Starts in-place editing of the node text; the new name is applied in
            // treeView_AfterLabelEdit.
            if (null != treeView.SelectedNode)
                treeView.SelectedNode.BeginEdit ();
            }
        #endregion
        }
    }

#pragma warning restore 1591
