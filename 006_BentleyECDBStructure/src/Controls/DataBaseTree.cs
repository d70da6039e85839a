using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// This class contains constants that represent indexes of images in image list.
    /// </summary>
    internal class ImageIndexes
    {
        /// <summary>
        /// Index of database image in image list.
        /// </summary>
        public const int DataBase = 0;

        /// <summary>
        /// Index of table image in image list.
        /// </summary>
        public const int Table = 1;

        /// <summary>
        /// Index of column image in image list.
        /// </summary>
        public const int Column = 2;

        /// <summary>
        /// Index of folder image in image list.
        /// </summary>
        public const int Folder = 3;

        /// <summary>
        /// Index of opened folder image in image list.
        /// </summary>
        public const int OpenedFolder = 4;

        /// <summary>
        /// Gets image index for particular named object
        /// </summary>
        /// <param name="no"><see cref="NamedObject"/></param>
        /// <returns>image index</returns>
        public static int GetImageIndex(NamedObject no)
        {
            // Keys share the column image. Any other NamedObject falls back to the folder image.
            if (no is Table)
            {
                return ImageIndexes.Table;
            }
            else if (no is Database)
            {
                return ImageIndexes.DataBase;
            }
            else if (no is Column || no is Key)
            {
                return ImageIndexes.Column;
            }
            else
            {
                return ImageIndexes.Folder;
            }
        }
    }

    /// <summary>
    /// This class contains data that is passed with events.
    /// </summary>
    public class DataBaseTreeEventArgs : EventArgs
    {
        /// <summary>
        /// Private field for backing  <see cref="Item"/> property.
        /// </summary>
        private object _dataBaseItem;

        /// <summary>
        /// Initializes a new instance of the <see cref="DataBaseTreeEventArgs"/> class.
        /// </summary>
        /// <param name="dataBaseItem">a value for <see cref="Item"/> property</param>
        public DataBaseTreeEventArgs(object dataBaseItem)
        {
            _dataBaseItem = dataBaseItem;
        }

        /// <summary>
        /// Gets item that has been edited and fires events. This can also be a collection of items.
        /// </summary>
        public object Item
        {
            get { return _dataBaseItem; }
        }
    }

    /// <summary>
    /// This class represents DataBase as a tree and contains logic that allows user to see databases structure
    /// and modify data in the tree.
    /// </summary>
    [System.CLSCompliant(false)]
	public class DataBaseTree
	{
        #region Private constants and fields

        /// <summary>
        /// Private field backing <see cref="TreeView"/> property.
        /// </summary>
        private TreeView _treeView;

        /// <summary>
        /// Handler that is attached to the tree view's BeforeExpand event.
        /// </summary>
        System.Windows.Forms.TreeViewCancelEventHandler beforeExpandHandler;

        /// <summary>
        /// Event that is fired before a database tree node collapse.
        /// </summary>
        System.Windows.Forms.TreeViewCancelEventHandler beforeCollapse;

        /// <summary>
        /// Event that is fired when any DB object is added.
        /// </summary>
        NamedObjectEventHandler objectAdded;

        /// <summary>
        /// Event that is fired when any tree node is going to be removed.
        /// </summary>
        NamedObjectEventHandler objectRemoved;

        /// <summary>
        /// Event that is fired when a database object is changed.
        /// </summary>
        DatabaseEventHandler databaseChanged;

        /// <summary>
        /// Event that is fired when a table is added.
        /// </summary>
        TableEventHandler tableAdded;

        /// <summary>
        /// Event that is fired when a table is removed.
        /// </summary>
        TableEventHandler tableRemoved;

        /// <summary>
        /// Event that is fired when a table is changed.
        /// </summary>
        TableEventHandler tableChanged;

        /// <summary>
        /// Event that is fired when a table column is added.
        /// </summary>
        ColumnEventHandler columnAdded;

        /// <summary>
        /// Event that is fired when a table column is removed from the table.
        /// </summary>
        ColumnEventHandler columnRemoved;

        /// <summary>
        /// Event that is fired when a table's column is changed.
        /// </summary>
        ColumnEventHandler columnChanged;

        /// <summary>
        /// Event that is fired when a foreign key is added to the table.
        /// </summary>
        ForeignKeyEventHandler foreignKeyAdded;

        /// <summary>
        /// Event that is fired when a table's foreign key is removed.
        /// </summary>
        ForeignKeyEventHandler foreignKeyRemoved;

        /// <summary>
        /// Event that is fired when a table's foreign key is changed.
        /// </summary>
        ForeignKeyEventHandler foreignKeyChanged;

        /// <summary>
        /// Event that is fired when an index is added to a table.
        /// </summary>
        IndexEventHandler indexAdded;

        /// <summary>
        /// Event that is fired when an index is removed.
        /// </summary>
        IndexEventHandler indexRemoved;

        /// <summary>
        /// Event that is fired when an index is changed.
        /// </summary>
        IndexEventHandler indexChanged;

        /// <summary>
        /// Reference to the whole database collection.
        /// </summary>
        DatabaseCollection _dataBases;

        /// <summary>
        /// Hash table that stores references to nodes. Database or table objects are used for representing a node.
        /// </summary>
        Hashtable _tagsToNodesMap;

        #endregion Private constants and fields

        #region Public fields

        /// <summary>
        /// Flag that indicates if an operation is performed programmatically.
        /// </summary>
        public bool IsUpdatedProgrammatically = false;

        #endregion Public fields

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="DataBaseTree"/> class.
        /// </summary>
        /// <param name="database"><see cref="DatabaseCollection"/></param>
        /// <param name="treeView">reference to system TreeView control</param>
        public DataBaseTree(DatabaseCollection database, TreeView treeView)
        {
            // Maps each model object (database, table, collection, column, key or index) to its
            // tree node. There is one entry per object, and a later node for the same object
            // replaces the earlier one.
            _tagsToNodesMap = new Hashtable();
            // Handlers are kept in fields so that the very same delegate instances can be removed
            // in UnsubscribeEvents and Dispose.
            beforeExpandHandler = new System.Windows.Forms.TreeViewCancelEventHandler(this.TreeView_BeforeExpand);
            beforeCollapse = new System.Windows.Forms.TreeViewCancelEventHandler(this.TreeView_BeforeCollapse);
            objectAdded = new NamedObjectEventHandler(this.OnDBAdded);
            objectRemoved = new NamedObjectEventHandler(this.OnDBRemoved);
            databaseChanged = new DatabaseEventHandler(this.OnDBChanged);
            tableAdded = new TableEventHandler(this.OnTableAdded);
            tableRemoved = new TableEventHandler(this.OnTableRemoved);
            tableChanged = new TableEventHandler(this.OnTableChanged);
            columnAdded = new ColumnEventHandler(this.OnColumnAdded);
            columnRemoved = new ColumnEventHandler(this.OnColumnRemoved);
            columnChanged = new ColumnEventHandler(this.OnColumnChanged);
            foreignKeyAdded = new ForeignKeyEventHandler(this.OnForeignKeyAdded);
            foreignKeyRemoved = new ForeignKeyEventHandler(this.OnForeignKeyRemoved);
            foreignKeyChanged = new ForeignKeyEventHandler(this.OnForeignKeyChanged);
            indexAdded = new IndexEventHandler(this.OnIndexAdded);
            indexRemoved = new IndexEventHandler(this.OnIndexRemoved);
            indexChanged = new IndexEventHandler(this.OnIndexChanged);
            
            _treeView = treeView;
            _dataBases = database;
            // Collection-level events track databases being added or removed. Per-database events
            // are attached below for existing databases and in OnDBAdded for new ones.
            _dataBases.ObjectAdded += this.objectAdded;
            _dataBases.ObjectRemoved += this.objectRemoved;
            TreeView.BeforeExpand += this.beforeExpandHandler;
            TreeView.BeforeCollapse += this.beforeCollapse;

            foreach (Database db in _dataBases)
            {
                SubscribeEvents(db);
            }
        }
        #endregion Constructor

        #region Public properties

        /// <summary>
		/// Build tree from the object.
		/// </summary>
		public void Refresh()
		{
			// Clearing the nodes does not clear _tagsToNodesMap. Entries are overwritten by
			// AssignTagToNode as the tree is rebuilt.
			TreeView.Nodes.Clear();
			PopulateRootNodes();
			foreach (TreeNode node in TreeView.Nodes)
			{
				// The whole tree is built eagerly. Placeholder children are replaced by real nodes
				// before anything is expanded.
				PopulateChildNodes(node, true);
			}
		}
        
        /// <summary>
        /// Gets a reference to wrapped database.
        /// </summary>
        public DatabaseCollection Database
        {
            get { return _dataBases; }
        }

        /// <summary>
        /// Gets reference to enclosed system TreeView control.
        /// </summary>
        public TreeView TreeView
        {
            get { return _treeView; }
        }
        #endregion Public properties
        
        /// <summary>
        /// Select a treenode that corresponds a specified NamedObject
        /// </summary>
        /// <param name="no"><see cref="NamedObject"/> to be found in the tree</param>
        public void SelectNamedObject(NamedObject no)
        {
            // The Hashtable indexer returns null for an unknown key, so objects without a node are
            // ignored.
            TreeNode node = _tagsToNodesMap[no] as TreeNode;
            // A node without a parent is the root "Databases" node and is never selected from
            // here.
            if (node != null && node.Parent != null && TreeView != null)
            {
                // The reselection is skipped only when the node is the first child of the node
                // that is already selected.
                if (node != node.Parent.FirstNode || node.Parent != TreeView.SelectedNode)
                {
                    // The flag makes treeView_AfterSelect ignore this selection so the editor is
                    // not reopened. It must be reset immediately after.
                    IsUpdatedProgrammatically = true;
                    TreeView.SelectedNode = node;
                    IsUpdatedProgrammatically = false;
                }
            }
        }

        #region Private methods that create tree nodes

        /// <summary>
        /// Create and add the root node only.
        /// </summary>
        private void PopulateRootNodes()
        {
            TreeView.BeginUpdate();
            TreeNode n = new TreeNode(LocalizedStrings.Databases);
            // An empty child makes the expand glyph appear. PopulateChildNodes clears it when real
            // children are added.
            n.Nodes.Add(new TreeNode());
            AssignTagToNode(_dataBases, n);
            TreeView.Nodes.Add(n);
            TreeView.EndUpdate();
        }

        /// <summary>
		/// Create child nodes.
		/// </summary>
		/// <param name="parent"><see cref="TreeNode"/> parent node</param>
		/// <param name="recursive">indicates whether to populate the child nodes recursively</param>
		private void PopulateChildNodes(TreeNode parent, bool recursive)
		{
			// BeginUpdate/EndUpdate calls nest through the recursion. Redrawing resumes only when
			// the outermost call ends.
			TreeView.BeginUpdate();
			// Removes the placeholder and any earlier children, so repeated calls do not duplicate
			// nodes.
			parent.Nodes.Clear();
            if (parent.Tag is NamedObjectCollection)
            {
                AddNONodes(parent);
            }
			else if (parent.Tag is Database)
			{
				// A database shows a single Tables folder.
				parent.Nodes.Add(CreateCollectionNode(((Database)parent.Tag).Tables));
			}
			else if (parent.Tag is Table)
			{
				// Table folders always appear in the order Columns, PrimaryKeys, Indexes,
				// ForeignKeys.
				Table t = parent.Tag as Table;
				parent.Nodes.Add(CreateCollectionNode(t.Columns));
				parent.Nodes.Add(CreateCollectionNode(t.PrimaryKeys));
				parent.Nodes.Add(CreateCollectionNode(t.Indexes));
				parent.Nodes.Add(CreateCollectionNode(t.ForeignKeys));
			}
			// Each child subtree is rebuilt from the model, replacing whatever it already held.
			if (recursive)
			{
				foreach (TreeNode node in parent.Nodes)
				{
					PopulateChildNodes(node, recursive);
				}
			}
			TreeView.EndUpdate();
		}

        /// <summary>
        /// Assigns a tag to a node and keeps reference to the node-tag corresondence
        /// </summary>
        /// <param name="tag">tag</param>
        /// <param name="node"><see cref="TreeNode"/></param>
        private void AssignTagToNode(object tag, TreeNode node)
        {
            node.Tag = tag;
            // Overwriting keeps the map pointing at the newest node for a tag after a rebuild.
            if (_tagsToNodesMap.ContainsKey(tag))
            {
                _tagsToNodesMap[tag] = node;
            }
            else
            {
                _tagsToNodesMap.Add(tag, node);
            }
        }

        /// <summary>
        /// Tries to create NamedObject node
        /// </summary>
        /// <param name="tag">tag of the node that has an associated NamedObject</param>
        /// <returns>created node</returns>
        private TreeNode CreateNONode(NamedObject tag)
        {
            TreeNode newNode = new TreeNode(tag.Name);
            newNode.ImageIndex = ImageIndexes.GetImageIndex(tag);
            newNode.SelectedImageIndex = ImageIndexes.GetImageIndex(tag);
            AssignTagToNode(tag, newNode);

            // Columns, indexes and foreign keys are leaves, so they get no placeholder and no
            // expand glyph.
            if (!(tag is Column) && !(tag is Index) && !(tag is ForeignKey))
            {
                newNode.Nodes.Add(new TreeNode());
            }
            
            // The subtree is built immediately, so a newly added table appears with all its
            // folders.
            PopulateChildNodes(newNode, true);
            return newNode;
        }

        /// <summary>
        /// Creates a folder node for a collection.
        /// </summary>
        /// <param name="collection"><see cref="NamedObjectCollection"/></param>
        /// <returns>new node</returns>
        private TreeNode CreateCollectionNode(NamedObjectCollection collection)
		{
			TreeNode newNode = new TreeNode();
			if (collection is ColumnCollection)
			{
				newNode.Text = LocalizedStrings.Columns;
			}
			else if (collection is PrimaryKeyCollection)
			{
				newNode.Text = LocalizedStrings.PrimaryKey;
			}
			else if (collection is IndexCollection)
			{
				newNode.Text = LocalizedStrings.Indexes;
			}
			else if (collection is ForeignKeyCollection)
			{
				newNode.Text = LocalizedStrings.ForeignKeys;
			}
			else if (collection is TableCollection)
			{
				newNode.Text = LocalizedStrings.Tables;
			}

			// Starts as a closed folder. TreeView_BeforeExpand and TreeView_BeforeCollapse swap it
			// between the closed and opened images.
			newNode.ImageIndex = ImageIndexes.Folder;
			newNode.SelectedImageIndex = ImageIndexes.Folder;
			AssignTagToNode(collection, newNode);

			newNode.Nodes.Add(new TreeNode());
			PopulateChildNodes(newNode, true);
			return newNode;
		}
		#endregion Private methods that create tree nodes

		#region Private methods for events

		/// <summary>
		/// Changes folder image before expand
		/// </summary>
		/// <param name="sender"><see cref="TreeView"/></param>
		/// <param name="args"><see cref="TreeViewCancelEventArgs"/></param>
		private void TreeView_BeforeExpand(object sender, TreeViewCancelEventArgs args)
		{
			// Only folder nodes change image. The selected image is kept equal so a selected
			// folder shows the same icon.
			if (args.Node.ImageIndex == ImageIndexes.Folder)
			{
				args.Node.ImageIndex = ImageIndexes.OpenedFolder;
				args.Node.SelectedImageIndex = args.Node.ImageIndex;
			}
		}
		
        /// <summary>
        /// Changes folder image before collapse
        /// </summary>
        /// <param name="sender"><see cref="TreeView"/></param>
        /// <param name="args"><see cref="TreeViewCancelEventArgs"/></param>
        private void TreeView_BeforeCollapse(object sender, TreeViewCancelEventArgs args)
		{
			if (args.Node.ImageIndex == ImageIndexes.OpenedFolder)
			{
				args.Node.ImageIndex = ImageIndexes.Folder;
				args.Node.SelectedImageIndex = args.Node.ImageIndex;
			}
		}

		/// <summary>
		/// Adds node that represents a new database.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="NamedObjectEventArgs"/></param>
		private void OnDBAdded(object sender, NamedObjectEventArgs args)
		{
            // The database is subscribed before its node is built, so later changes to it reach
            // the tree.
            SubscribeEvents((Database)args.Object);
			// If Refresh has not been called there is no root node. The new node is still built
			// and mapped, but it is not attached.
			TreeNode node = _tagsToNodesMap[_dataBases] as TreeNode;
			TreeNode newNode = CreateNONode((Database)args.Object);
			if (node != null)
			{
				node.Nodes.Add(newNode);
			}
		}

		/// <summary>
		/// Removes node that represents a database from tree.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="NamedObjectEventArgs"/></param>
		private void OnDBRemoved(object sender, NamedObjectEventArgs args)
		{
            // The database is unsubscribed first, so none of its further events reach this tree.
            UnsubscribeEvents((Database)args.Object);
			TreeNode node = _tagsToNodesMap[_dataBases] as TreeNode;
			TreeNode toBeRemoved = _tagsToNodesMap[args.Object] as TreeNode;
			if (node != null && toBeRemoved != null)
			{
				node.Nodes.Remove(toBeRemoved);
			}
		}

		/// <summary>
		/// Changes database node.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="DatabaseEventArgs"/></param>
		private void OnDBChanged(object sender, DatabaseEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.Database] as TreeNode;
			if (node != null)
			{
				node.Text = args.Database.Name;
			}
		}

		/// <summary>
		/// Adds node that represents a new table.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="TableEventArgs"/></param>
		private void OnTableAdded(object sender, TableEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.Table.Database.Tables] as TreeNode;
			TreeNode newNode = CreateNONode(args.Table);
			if (node != null)
			{
				node.Nodes.Add(newNode);
			}
		}

		/// <summary>
		/// Removes node that represents a table from tree
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="TableEventArgs"/></param>
		private void OnTableRemoved(object sender, TableEventArgs args)
		{
			// The owning Tables folder is looked up through the sender, so the sender must be the
			// Database that owned the table.
			TreeNode node = _tagsToNodesMap[(sender as Database).Tables] as TreeNode;
			TreeNode toBeRemoved = _tagsToNodesMap[args.Table] as TreeNode;
			if (node != null && toBeRemoved != null)
			{
				node.Nodes.Remove(toBeRemoved);
			}
		}

		/// <summary>
		/// Changes table node.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="TableEventArgs"/></param>
		private void OnTableChanged(object sender, TableEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.Table] as TreeNode;
			if (node != null)
			{
                node.Text = args.Table.Name;
			}
		}

		/// <summary>
		/// Adds child node that represents a new table column.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="ColumnEventArgs"/></param>
		private void OnColumnAdded(object sender, ColumnEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.Column.Table.Columns] as TreeNode;
			TreeNode newNode = CreateNONode(args.Column);
			if (node != null)
			{
				node.Nodes.Add(newNode);
			}
		}

		/// <summary>
		/// Removes column child node from a table node.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="ColumnEventArgs"/></param>
		private void OnColumnRemoved(object sender, ColumnEventArgs args)
		{
			TreeNode tableNode = _tagsToNodesMap[args.Table.Columns] as TreeNode;
			TreeNode columnNode = _tagsToNodesMap[args.Column] as TreeNode;
			if (tableNode != null && columnNode != null)
			{
				tableNode.Nodes.Remove(columnNode);
			}
		}

		/// <summary>
		/// Changes tables column node.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="ColumnEventArgs"/></param>
		private void OnColumnChanged(object sender, ColumnEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.Column] as TreeNode;
			if (node != null)
			{
				node.Text = args.Column.Name;
			}
		}

		/// <summary>
		/// Adds child node that represents a new foreign key.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="ForeignKeyEventArgs"/></param>
		private void OnForeignKeyAdded(object sender, ForeignKeyEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.ForeignKey.Table.ForeignKeys] as TreeNode;
			TreeNode newNode = CreateNONode(args.ForeignKey);
			if (node != null)
			{
				node.Nodes.Add(newNode);
			}
		}

		/// <summary>
		/// Removes foreign key child node from a table node.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="ForeignKeyEventArgs"/></param>
		private void OnForeignKeyRemoved(object sender, ForeignKeyEventArgs args)
		{
			TreeNode tableNode = _tagsToNodesMap[args.Table.ForeignKeys] as TreeNode;
			TreeNode foreignKeyNode = _tagsToNodesMap[args.ForeignKey] as TreeNode;
			if (tableNode != null && foreignKeyNode != null)
			{
				tableNode.Nodes.Remove(foreignKeyNode);
			}
		}

		/// <summary>
		/// Changes table's foreign key node.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="ForeignKeyEventArgs"/></param>
		private void OnForeignKeyChanged(object sender, ForeignKeyEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.ForeignKey] as TreeNode;
			if (node != null)
			{
				node.Text = args.ForeignKey.Name;
			}
		}

		/// <summary>
		/// Adds node that represents a new index.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="IndexEventArgs"/></param>
		private void OnIndexAdded(object sender, IndexEventArgs args)
		{
            TreeNode node;
            // Primary keys live under the PrimaryKeys folder and all other indexes under Indexes.
            if (args.Index is PrimaryKey)
            {
                node = _tagsToNodesMap[args.Index.Table.PrimaryKeys] as TreeNode;
            }
            else
            {
                node = _tagsToNodesMap[args.Index.Table.Indexes] as TreeNode;
            }
			TreeNode newNode = CreateNONode(args.Index);
			if (node != null)
			{
				node.Nodes.Add(newNode);
			}
		}

		/// <summary>
		/// Removes node that represents a index from tree
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="IndexEventArgs"/></param>
		private void OnIndexRemoved(object sender, IndexEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.Table.Indexes] as TreeNode;
			TreeNode toBeRemoved = _tagsToNodesMap[args.Index] as TreeNode;
			if (node != null && toBeRemoved != null)
			{
				node.Nodes.Remove(toBeRemoved);
			}
		}

		/// <summary>
		/// Changes index node.
		/// </summary>
		/// <param name="sender"><see cref="Database"/></param>
		/// <param name="args"><see cref="IndexEventArgs"/></param>
		private void OnIndexChanged(object sender, IndexEventArgs args)
		{
			TreeNode node = _tagsToNodesMap[args.Index] as TreeNode;
			if (node != null)
			{
                node.Text = args.Index.Name;
			}
		}
        #endregion Private methods for events
        #region Private helper methods

        /// <summary>
        /// Subscribes a single database to events
        /// </summary>
        /// <param name="db"><see cref="Database"/></param>
        private void SubscribeEvents(Database db)
        {
            db.DatabaseChanged += this.databaseChanged;
            db.TableAdded += this.tableAdded;
            db.TableRemoved += this.tableRemoved;
            db.TableChanged += this.tableChanged;
            db.ColumnAdded += this.columnAdded;
            db.ColumnRemoved += this.columnRemoved;
            db.ColumnChanged += this.columnChanged;
            db.ForeignKeyAdded += this.foreignKeyAdded;
            db.ForeignKeyRemoved += this.foreignKeyRemoved;
            db.ForeignKeyChanged += this.foreignKeyChanged;
            db.IndexAdded += this.indexAdded;
            db.IndexRemoved += this.indexRemoved;
            db.IndexChanged += this.indexChanged;
        }

        /// <summary>
        /// Unsubscribes a single database from events.
        /// </summary>
        /// <param name="db"><see cref="Database"/></param>
        private void UnsubscribeEvents(Database db)
        {
            db.DatabaseChanged -= this.databaseChanged;
            db.TableAdded -= this.tableAdded;
            db.TableRemoved -= this.tableRemoved;
            db.TableChanged -= this.tableChanged;
            db.ColumnAdded -= this.columnAdded;
            db.ColumnRemoved -= this.columnRemoved;
            db.ColumnChanged -= this.columnChanged;
            db.ForeignKeyAdded -= this.foreignKeyAdded;
            db.ForeignKeyRemoved -= this.foreignKeyRemoved;
            db.ForeignKeyChanged -= this.foreignKeyChanged;
            db.IndexAdded -= this.indexAdded;
            db.IndexRemoved -= this.indexRemoved;
            db.IndexChanged -= this.indexChanged;
        }

        /// <summary>
        /// Addes nodes to a tree in accordance with the number of child nodes in the collection
        /// </summary>
        /// <param name="parent"><see cref="TreeNode"/></param>
        private void AddNONodes(TreeNode parent)
        {
            // One node is created per object, in the collection's enumeration order.
            NamedObjectCollection collection = parent.Tag as NamedObjectCollection;
            foreach (NamedObject no in collection)
            {
                TreeNode node = CreateNONode(no);
                parent.Nodes.Add(node);
            }
        }
        #endregion Private helper methods

        /// <summary>
        /// This method is called when user deletes tree this class represents.
        /// </summary>
        public virtual void Dispose()
        {
            // The same delegate instances attached in the constructor are removed. The nodes
            // themselves stay in the TreeView.
            this.TreeView.BeforeExpand -= this.beforeExpandHandler;
            this.TreeView.BeforeCollapse -= this.beforeCollapse;
            _dataBases.ObjectAdded -= this.objectAdded;
            _dataBases.ObjectRemoved -= this.objectRemoved;

            foreach (Database db in _dataBases)
            {
                UnsubscribeEvents(db);
            }
        }
	}

	/// <summary>
	/// This control is a wrapper for DatabaseTree class, which is what really shows database structure.
	/// </summary>
	[System.CLSCompliant(false)]
    public class DataBaseTreeControl : System.Windows.Forms.UserControl
    {
        #region Private fields

        /// <summary>
        /// Splitter control.
        /// </summary>
        private System.Windows.Forms.Splitter splitter;

        /// <summary>
        /// Contains custom tree model that represents database structure.
        /// </summary>
        private System.Windows.Forms.TreeView treeView;

        /// <summary>
        /// Toolbar that is defined in table editor control. In this control toolbar buttons are only placed.
        /// </summary>
        private System.Windows.Forms.ToolBar toolBar;

        /// <summary>
        /// Container for table editor.
        /// </summary>
        private TableEditor m_EditorContainer;

        /// <summary>
        /// Contains table editor and toolbar.
        /// </summary>
        private System.Windows.Forms.Panel rightPanel;

        /// <summary>
        /// Tree model that represents database structure.
        /// </summary>
        private DataBaseTree _tree;

        /// <summary>
        /// Context menu that is defined in table editor. In this control it is only aggrigated.
        /// </summary>
        private System.Windows.Forms.ContextMenu _contextMenu;

        /// <summary>
        /// Initializing <see cref="ChangeToolbarButtonsStateEventHandler"/> for keeping reference to
        /// the method that is subscribed to the event of editor's change of toolbar buttons state.
        /// </summary>
        private ChangeToolbarButtonsStateEventHandler changeButtonsState;

        /// <summary>
        /// A reference to method that subscribes to events of <see cref="ErrorProviderWithNotification.ErrorNotification"/>.
        /// </summary>
        private ErrorProviderNotificationHandler errorNotificationHandler;

        /// <summary>
        /// A reference to method that subscribes to events fired when an another object gets selected in the tree view.
        /// </summary>
        private NamedObjectEventHandler selectionChanged;

        #endregion Private fields

        #region Constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="DataBaseTreeControl"/> class, which is page that is displayed on UI.
		/// </summary>
        public DataBaseTreeControl()
        {
            InitializeComponent();

            // load image list for treeView
            treeView.ImageList = new ImageList();
            // The image order in this bitmap must match the ImageIndexes constants.
            UIHelper.LoadImages(treeView.ImageList, "Bentley.EC.DBStructure.Resources.Icons.bmp");

            // load image list for toolbar
            toolBar.ImageList = new ImageList();
            // Colour depth and size are set before the images are loaded, because the list takes
            // its format from these settings.
            toolBar.ImageList.ColorDepth = ColorDepth.Depth32Bit;
            toolBar.ImageList.ImageSize = new Size(32, 32);
            UIHelper.LoadImages(toolBar.ImageList, "Bentley.EC.DBStructure.Resources.ToolbarIcons.bmp");

            // set ups table editor
            m_EditorContainer.PageChanged += new PageChangedEventHandler(editor_PageChanged);
            this.changeButtonsState = new ChangeToolbarButtonsStateEventHandler(this.OnChangeButtonState);
            m_EditorContainer.ChangeToolbarButtonsState += this.changeButtonsState;
            toolBar.ButtonClick += new ToolBarButtonClickEventHandler(this.toolbar_ButtonClick);

            this.errorNotificationHandler = new ErrorProviderNotificationHandler(this.ErrorNotificationHandler);
            // This subscribes to a shared singleton.
            ErrorProviderWithNotification.Instance.ErrorNotification += this.errorNotificationHandler;
            this.selectionChanged = new NamedObjectEventHandler(this.OnSelectionChanged);
            m_EditorContainer.SelectionChanged += this.selectionChanged;
        }
        #endregion Constructor

        #region Public properties
        /// <summary>
        /// Gets and sets context menu that table editor uses to display it in tree and grid views.
        /// </summary>
        public System.Windows.Forms.ContextMenu DynamicContextMenu
        {
            get { return _contextMenu; }
            set
            {
                // In read-only mode the assignment is ignored and the editor keeps its previous
                // menu.
                if (UI.IsEditable)
                {
                    _contextMenu = value;
                    this.m_EditorContainer.ContextMenu = value;
                }
            }
        }

		/// <summary>
		/// Gets and sets a reference to a database object.
		/// </summary>
        public DatabaseCollection Database
        {
            get
            {
                if (_tree == null)
                {
                    return null;
                }
                return _tree.Database;
            }
            set
            {
				// Assigning the same collection again does nothing, which avoids rebuilding the
				// tree.
				if (value == this.Database)
				{
					return;
				}
				
				if (_tree != null)
                {
                    // The old tree's handlers are detached before a new tree attaches to the same
                    // TreeView and its events.
                    _tree.Dispose();
                }

				if (value != null)
				{
					Enabled = true;
					_tree = new DataBaseTree(value, treeView);
					// The DataBaseTree constructor does not create nodes, so Refresh is required
					// to build them.
					_tree.Refresh();
					m_EditorContainer.DatabaseCollection = value;
				}
                else
				{
					treeView.Nodes.Clear();
					Enabled = false;
				}
            }
        }

        /// <summary>
        /// Gets an instance of <see cref="DataBaseTree"/> class, which is tree of user control.
        /// </summary>
        public DataBaseTree DataBaseTree
        {
            get { return _tree; }
        }
        #endregion Public properties

        #region Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DataBaseTreeControl));
            this.splitter = new System.Windows.Forms.Splitter();
            this.treeView = new System.Windows.Forms.TreeView();
            this.rightPanel = new System.Windows.Forms.Panel();
            this.m_EditorContainer = new TableEditor();
            this.toolBar = new System.Windows.Forms.ToolBar();
            this.rightPanel.SuspendLayout();
            this.SuspendLayout();
			// 
			// splitter
			// 
			resources.ApplyResources(this.splitter, "splitter");
			this.splitter.Name = "splitter";
			this.splitter.TabStop = false;
			// 
			// treeView
			// 
			resources.ApplyResources(this.treeView, "treeView");
			this.treeView.HideSelection = false;
			this.treeView.LabelEdit = true;
			this.treeView.Name = "treeView";
			this.treeView.AfterLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(this.treeView_AfterLabelEdit);
			this.treeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeView_AfterSelect);
			this.treeView.BeforeLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(this.treeView_BeforeLabelEdit);
			// 
			// rightPanel
			// 
			this.rightPanel.Controls.Add(this.m_EditorContainer);
			this.rightPanel.Controls.Add(this.toolBar);
			resources.ApplyResources(this.rightPanel, "rightPanel");
			this.rightPanel.Name = "rightPanel";
			// 
			// m_EditorContainer
			// 
			this.m_EditorContainer.DatabaseCollection = null;
			resources.ApplyResources(this.m_EditorContainer, "m_EditorContainer");
			this.m_EditorContainer.Name = "m_EditorContainer";
			// 
			// toolBar
			// 
			resources.ApplyResources(this.toolBar, "toolBar");
			this.toolBar.Name = "toolBar";
			// 
			// DataBaseTreeControl
			// 
			this.Controls.Add(this.rightPanel);
			this.Controls.Add(this.splitter);
			this.Controls.Add(this.treeView);
			this.Name = "DataBaseTreeControl";
			resources.ApplyResources(this, "$this");
			this.rightPanel.ResumeLayout(false);
			this.ResumeLayout(false);

		}
        #endregion Designer generated code

        #region Private event handlers
        
		/// <summary>
		/// Changes the enabled state of the toolbar.
		/// </summary>
		/// <param name="control"><see cref="Control"/> associated with eventual error</param>
		/// <param name="message">message that describes the error</param>
		private void ErrorNotificationHandler(Control control, string message)
		{
			// A null message means no error. While an error is shown, the tree, toolbar and
			// context menu are disabled so the user cannot move away from the invalid input.
			bool state = (message == null);
			toolBar.Enabled = treeView.Enabled = state;
            this.m_EditorContainer.ContextMenu = state ? _contextMenu : null;
		}
		
		/// <summary>
		/// Change toolbar and context menu buttons state 
		/// </summary>
		/// <param name="sender">event sender</param>
		/// <param name="args">event arguments <see cref="ChangeToolbarButtonsStateEventArgs"/></param>
		private void OnChangeButtonState(object sender, ChangeToolbarButtonsStateEventArgs args)
		{
			toolBar.SuspendLayout();

			if (UI.IsEditable)
			{
				// ButtonNames and ButtonStates are parallel arrays: entry i of each describes the
				// same button.
				for (int i = 0; i < args.ButtonNames.Length; i++)
				{
					SetButtonState(args.ButtonNames[i], args.ButtonStates[i]);
                }
			}
			else
			{
				// In read-only mode only the Load and Remove buttons follow the editor state,
				// all other buttons are disabled.
                
				toolBar.Visible = false;
				
				// The toolbar stays hidden unless the page offers a Load button.
				if (toolBar.Buttons.ContainsKey(LocalizedStrings.Load))
				{
                    foreach (ToolBarButton button in toolBar.Buttons)
					{
						if (button.Name == LocalizedStrings.Load || button.Name == LocalizedStrings.Remove)
						{
							// setting buttons state according to editor state
							for (int i = 0; i < args.ButtonNames.Length; i++)
							{
								if (args.ButtonNames[i] == button.Name)
								{
									button.Enabled = args.ButtonStates[i];
								}
							}
						}
						else
						{
							button.Enabled = false;
						}
					}
					toolBar.Visible = true;
				}
			}

			toolBar.ResumeLayout();
			// Refresh forces a repaint so the new enabled states show at once.
			toolBar.Refresh();
		}

		/// <summary>
		/// Enable or disable button with specified name.
		/// </summary>
		/// <param name="name">name of the button</param>
		/// <param name="state">new state of the button</param>
		private void SetButtonState(string name, bool state)
		{
            // set enabled state of context menu item
            if (_contextMenu != null && _contextMenu.MenuItems.ContainsKey(name))
			{
				// Menu items carry the same Name as the toolbar buttons, so one name updates both.
				_contextMenu.MenuItems[name].Enabled = state;
			}

            // set enabled state of toolbar button
			if (toolBar.Buttons.ContainsKey(name))
			{
				toolBar.Buttons[name].Enabled = state;
			}
		}

		/// <summary>
		/// Opens table for editing.
		/// </summary>
		/// <param name="sender"><see cref="TreeView"/></param>
		/// <param name="e"><see cref="TreeViewEventArgs"/></param>
		private void treeView_AfterSelect(object sender, TreeViewEventArgs e)
		{
            // Selections made by DataBaseTree.SelectNamedObject come from the editor itself and
            // must not reopen it.
            if (_tree.IsUpdatedProgrammatically)
            {
                return;
            }

            if (e.Node.Tag is NamedObject || e.Node.Tag is NamedObjectCollection)
			{
				m_EditorContainer.Edit(e.Node.Tag);
			}
		}

        #region Tree interface handlers
		/// <summary>
		/// Assigns a new name to an item<para/>
		/// Checks if a new name doesn't duplicate an already existent entry<para/>
		/// Prevents from renaming an entry with empty string
		/// </summary>
		/// <param name="sender"><see cref="TreeView"/></param>
		/// <param name="e"><see cref="NodeLabelEditEventArgs"/></param>
		private void treeView_AfterLabelEdit(object sender, NodeLabelEditEventArgs e)
		{
            // A null Label means the edit ended without a change. Blank or whitespace-only names
            // are rejected as well.
            if (string.IsNullOrEmpty(e.Label) || string.IsNullOrEmpty(e.Label.Trim()))
            {
                e.CancelEdit = true;
                return;
            }

            NamedObjectCollection nos = null;
            // Each object is checked against the sibling collection it belongs to, so names only
            // need to be unique within that collection.
            if (e.Node.Tag is Database)
			{
                nos = m_EditorContainer.DatabaseCollection;
			}
			else if (e.Node.Tag is Table)
			{
                Table table = (Table)e.Node.Tag;
                nos = table.Database.Tables;
			}
			else if (e.Node.Tag is Column)
			{
				Column column = (Column)e.Node.Tag;
				nos = column.Table.Columns;
			}
			else if (e.Node.Tag is PrimaryKey)
			{
				// This branch must stay above the Index branch: a PrimaryKey is handled as an
				// Index, so the general test would also match it.
				Index pk = e.Node.Tag as Index;
				nos = pk.Table.PrimaryKeys;
			}
			else if (e.Node.Tag is Index)
			{
				Index index = e.Node.Tag as Index;
				nos = index.Table.Indexes;
			}
			else if (e.Node.Tag is ForeignKey)
			{
                ForeignKey foreignKey = e.Node.Tag as ForeignKey;
				nos = foreignKey.Table.ForeignKeys;
			}

            // A clash exists only when the name belongs to a different object, so renaming an item
            // to its own name, such as the same text, is allowed.
            if (nos.Contains(e.Label) && nos[e.Label] != e.Node.Tag)
			{
				MessageBox.Show(string.Format(LocalizedStrings.WithName1AlreadyExists, e.Node.Tag.GetType().Name, e.Label),
					LocalizedStrings.Error, MessageBoxButtons.OK, MessageBoxIcon.Error);
				e.CancelEdit = true;
				return;
			}

			((NamedObject)e.Node.Tag).Name = e.Label;
            // The node text is set directly as well, so the label is correct even if no change
            // event updates it.
            e.Node.Text = e.Label;
		}

		/// <summary>
		/// Set up label edit at BeginLabelEdit event. Allows rename for Database, Table, Column, PrimaryKey, ForeignKey and Index
		/// </summary>
		/// <param name="sender"><see cref="TreeView"/></param>
		/// <param name="e"><see cref="NodeLabelEditEventArgs"/></param>
		private void treeView_BeforeLabelEdit(object sender, NodeLabelEditEventArgs e)
		{
			// Folder and root nodes carry collection tags and cannot be renamed.
			if (!(e.Node.Tag is NamedObject))
			{
				e.CancelEdit = true;
			}
		}
        #endregion Tree interface handlers
        #region Editor event handlers

		private void editor_PageChanged(object sender, PageChangedEventArgs args)
		{
			// The toolbar is rebuilt from scratch for each editor page.
			toolBar.Buttons.Clear();
			
			if (!UI.IsEditable)
			{
				// In read-only mode the toolbar is only built when the page offers Load.
				bool found = false;
				foreach (string name in args.ButtonNames)
				{
					if (name == LocalizedStrings.Load)
					{
						found = true;
						break;
					}
				}
				if (!found)
				{
					toolBar.Visible = false;
					return;
				}
			}

			// Process toolbar buttons and add them to the toolbar
			SuspendLayout();

			if (args != null)
			{
				// ButtonNames, ButtonImageIndexes and ClickEventHandlers are parallel arrays and
				// must have the same length.
				if (args.ClickEventHandlers.Length != args.ButtonNames.Length)
				{
					throw new System.Exception(LocalizedStrings.InvalidNumberOfEventHandlersForButtons);
				}
				else
				{
					if (_contextMenu != null)
					{
						_contextMenu.MenuItems.Clear();
					}

					for (int i = 0; i < args.ButtonNames.Length; i++)
					{
						ToolBarButton tmpButton = new ToolBarButton(args.ButtonNames[i]);
						// A name of "-" produces a separator.
						if (args.ButtonNames[i] == "-")
						{
							tmpButton.Style = ToolBarButtonStyle.Separator;
						}
						tmpButton.Name = args.ButtonNames[i];
						toolBar.Buttons.Add(tmpButton);
						// Because the buttons were cleared above, the button just added has index
						// i.
						toolBar.Buttons[i].ImageIndex = args.ButtonImageIndexes[i];
						// The Tag stores the click handler, which toolbar_ButtonClick invokes.
						toolBar.Buttons[i].Tag = args.ClickEventHandlers[i];
						
						if (_contextMenu != null)
						{
							// The context menu mirrors the toolbar, using the same names and
							// handlers so SetButtonState can find both.
							MenuItem item = _contextMenu.MenuItems.Add(args.ButtonNames[i], args.ClickEventHandlers[i]);
							item.Name = args.ButtonNames[i];
						}
					}
				}
			}
			ResumeLayout();
		}
		#endregion Editor event handlers

		private void toolbar_ButtonClick(object sender, ToolBarButtonClickEventArgs e)
		{
			// Buttons without a handler, such as separators, do nothing when clicked.
			if (e.Button.Tag is EventHandler)
			{
				EventHandler tmp = e.Button.Tag as EventHandler;
				// The clicked button is passed as the sender.
				tmp(e.Button, new EventArgs());
			}
		}
		#endregion Private event handlers

		private void OnSelectionChanged(object sender, NamedObjectEventArgs args)
		{
			// A selection made in the editor moves the tree selection without reopening the
			// editor.
			_tree.SelectNamedObject(args.Object);
		}
    }
}
