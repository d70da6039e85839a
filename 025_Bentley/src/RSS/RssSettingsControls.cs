/*
 * Lets the user choose RSS feeds from a product tree built from a manifest seed, narrow each feed
 * by region and category, and save the choice. Initialize builds the tree through
 * ReadRssManifestSeed, then checks the nodes named in the saved subscription and rebuilds the
 * region and category lists for them. Each node's Tag holds an Outline whose Region and Category
 * strings start empty and grow into comma-separated codes as list items are checked. m_seedFeeds
 * keeps copies holding the full allowed lists, and these fill the check lists. The apply button
 * copies every checked node's Outline into m_feeds, serializes it and raises UpateButtonClicked.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Windows.Forms;
using Bentley.RSS.Support;

namespace Bentley.RSS
{
    public partial class RssSettingsControls : UserControl
    {
        #region Custom Events
        /// <summary>
        /// Raised only by CloseButton_Click; the control does nothing else when closing.
        /// </summary>
        [System.ComponentModel.Browsable(true)]
        public event EventHandler CloseButtonClicked;
        /// <summary>
        /// Raised by UpdateButton_Click, and only after the subscription has been serialized.
        /// </summary>
        [System.ComponentModel.Browsable(true)]
        public event EventHandler UpateButtonClicked;
        #endregion

        #region Private Fields
        /// <summary>
        /// The subscription being edited; UpdateButton_Click clears and rebuilds its Outlines on
        /// every click.
        /// </summary>
        SubscribedRSSFeeds m_feeds;
        /// <summary>
        /// Seed outlines keyed by Text, copied before their Region and Category are cleared, so
        /// they keep the full comma-separated lists offered for each feed. Only the first outline
        /// with a given Text is kept.
        /// </summary>
        Dictionary<string, Outline> m_seedFeeds;
        /// <summary>
        /// Holds two 16x16 icons: index 0 is the unchecked star, index 1 the checked star, as used
        /// by ProductTree_AfterCheck.
        /// </summary>
        ImageList m_imageList;
        #endregion

        /// <summary>
        /// The image list is built first, but it is only attached to productTree in Initialize.
        /// </summary>
        public RssSettingsControls()
        {
            InitializeImageList();
            InitializeComponent();
            m_seedFeeds = new Dictionary<string, Outline>();
            m_feeds = new SubscribedRSSFeeds();
            m_feeds.Outlines = new List<Outline>();
        }

        /// <summary>
        /// Must be called once after construction. The tree has to be filled from the seed before
        /// the saved feeds are read, because those feeds are matched to existing nodes.
        /// </summary>
        public void Initialize()
        {
            ReadRssManifestSeed();
            // SelectedImageIndex 0 keeps the unchecked star on a selected node until AfterCheck
            // gives that node its own index.
            productTree.ImageList = m_imageList;
            productTree.SelectedImageIndex = 0;
            // Without a settings provider the open-on-load choice cannot be stored, so its check
            // box is hidden.
            if (Utilities.SettingsProvider != null)
            {
                isOpenReaderCheckBox.Checked = Utilities.SettingsProvider.OpenReaderOnLoad;
            }
            else
            {
                isOpenReaderCheckBox.Visible = false;
            }
            // Initialize SubscribeRSSFeeds settings
            m_feeds = Utilities.DeserializeSubscribedFeeds();
            // A null result, null Outlines or an empty list all fall through to a fresh, empty
            // subscription.
            if (m_feeds != null && m_feeds.Outlines!= null && 0 < m_feeds.Outlines.Count)
            {
                foreach (Outline outline in m_feeds.Outlines)
                {
                    // Find searches every level by node key, which ReadRssManifestSeed sets to the
                    // outline Text. Saved feeds with no matching node are skipped.
                    TreeNode[] foundNodes = productTree.Nodes.Find(outline.Text, true);
                    if (0 < foundNodes.Length)
                    {
                        foundNodes[0].Checked = true;
                        // Replacing the seed Tag with the saved outline carries its saved Region
                        // and Category strings, so the lists built next show the earlier
                        // selection.
                        foundNodes[0].Tag = outline;
                        productTree.SelectedNode = foundNodes[0];
                        // This runs for each matched feed, so after the loop the selection and the
                        // panel state belong to the last feed found.
                        if (!GenerateCheckedLists(foundNodes[0]))
                            splitContainer2.Panel2Collapsed = true;
                        else
                            splitContainer2.Panel2Collapsed = false;
                    }
                }
            }
            else
            {
                m_feeds = new SubscribedRSSFeeds();
                m_feeds.Outlines = new List<Outline>();
            }
        }

        /// <summary>
        /// Fills the category list for node from its seed entry. Returns false, hiding the category
        /// controls where a category string exists but is empty, when node is null, has no seed
        /// entry or offers no categories.
        /// </summary>
        private bool GenerateCategoryCheckedList(TreeNode node)
        {
            if (node == null) return false;
            categoryCheckedListBox.Items.Clear();
            // Clearing the all box here does no work in AllCategoriesCB_CheckedChanged, which acts
            // only when the box becomes checked.
            allCategoryCheckBox.Checked = false;
            CheckState isChecked = CheckState.Unchecked;
            if (m_seedFeeds != null && 0 < m_seedFeeds.Count && m_seedFeeds.ContainsKey(node.Text))
            {
                String category = m_seedFeeds[node.Text].Category;
                if (String.IsNullOrEmpty(category))
                {
                    categoryGroup.Visible = false;
                    categoryLabel.Visible = false;
                    allCategoryCheckBox.Visible = false;
                    return false;
                }
                 categoryGroup.Visible = true;
                categoryLabel.Visible = true;
                allCategoryCheckBox.Visible = true;
               
                string[] categories = category.Split(',');
                // The node's own Outline holds the user's chosen codes; an empty value means no
                // narrowing, so every offered category is shown checked.
                string subCategory = (node.Tag as Outline).Category;

                foreach (string cat in categories)
                {
                    // Matches either the raw code or its CategoryMap value in the chosen string.
                    // For example, with categories "A,B" and a saved Category "A", only A is
                    // checked, and all are unchecked if the node itself is unchecked.
                    if (node.Checked && (String.IsNullOrEmpty(subCategory) || subCategory.Contains(cat) || ( RssFeedTool.CategoryMap.ContainsKey(cat) && subCategory.Contains(RssFeedTool.CategoryMap[cat]))))
                    {
                        isChecked = CheckState.Checked;
                    }
                    else
                    {
                        isChecked = CheckState.Unchecked;
                    }
                    // CategoryCodeMap turns a code into display text; unknown codes are shown as
                    // they are, and Category_ItemCheck maps the text back.
                    if (RssFeedTool.CategoryCodeMap.ContainsKey(cat))
                    {
                        categoryCheckedListBox.Items.Add(RssFeedTool.CategoryCodeMap[cat], isChecked);
                    }
                    else
                    {
                        categoryCheckedListBox.Items.Add(cat, isChecked);
                    }
                }
                // An empty-but-shown list cannot occur here, so equal counts mean every item is
                // checked, for example 3 of 3.
                if (categoryCheckedListBox.Items.Count == categoryCheckedListBox.CheckedItems.Count)
                {
                    allCategoryCheckBox.CheckState = CheckState.Checked;
                }
                else
                {
                    allCategoryCheckBox.CheckState = CheckState.Unchecked;
                }

                return true;
            }
            return false;
        }

        /// <summary>
        /// Same pattern as GenerateCategoryCheckedList for regions: RssFeedTool.GetRegionCode turns
        /// each seed entry into a RegionCode for display, and Region_ItemCheck maps the display
        /// text back through RegionMap.
        /// </summary>
        private bool GenerateRegionCheckedList(TreeNode node)
        {
            if (node == null) return false;
            regionCheckedListBox.Items.Clear();
            allRegionCheckBox.Checked = false;
            CheckState isChecked = CheckState.Unchecked;
            if (m_seedFeeds != null && 0 < m_seedFeeds.Count && m_seedFeeds.ContainsKey(node.Text))
            {
                String region = m_seedFeeds[node.Text].Region;
                if (String.IsNullOrEmpty(region))
                {
                    regionGroup.Visible = false;
                    regionLabel.Visible = false;
                    allRegionCheckBox.Visible = false;
                    return false;
                }
                regionGroup.Visible = true;
                regionLabel.Visible = true;
                allRegionCheckBox.Visible = true;
                
                string[] regions = region.Split(',');
                string subRegion = (node.Tag as Outline).Region;

                foreach (var reg in regions)
                {
                    // Unlike categories, regions are matched only on the raw seed text, with no
                    // mapping step.
                    if (node.Checked && (String.IsNullOrEmpty(subRegion) || subRegion.Contains(reg)))
                    {
                        isChecked = CheckState.Checked;
                    }
                    else
                    {
                        isChecked = CheckState.Unchecked;
                    }
                    RegionCode regCode = RssFeedTool.GetRegionCode(reg);
                    if (RssFeedTool.RegionCodeMap.ContainsKey(regCode))
                    {
                        regionCheckedListBox.Items.Add(RssFeedTool.RegionCodeMap[regCode], isChecked);
                    }
                    else
                    {
                        regionCheckedListBox.Items.Add(reg, isChecked);
                    }
                }
                if (regionCheckedListBox.Items.Count == regionCheckedListBox.CheckedItems.Count)
                {
                    allRegionCheckBox.CheckState = CheckState.Checked;
                }
                else
                {
                    allRegionCheckBox.CheckState = CheckState.Unchecked;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// The region list is built first so its pane can be collapsed on its own; the result is
        /// true if either list has anything to show.
        /// </summary>
        private bool GenerateCheckedLists(TreeNode node)
        {
            bool hasRegionToDisplay = GenerateRegionCheckedList(node);
            if (!hasRegionToDisplay)
            {
                splitContainerRegionCategory.Panel1Collapsed = true;
            }
            else
            {
                splitContainerRegionCategory.Panel1Collapsed = false;
            }
            bool hasCategoryToDisplay = GenerateCategoryCheckedList(node);
            // The category pane is not collapsed here; GenerateCategoryCheckedList hides its
            // controls instead.
            hasRegionToDisplay = hasRegionToDisplay || hasCategoryToDisplay;
            return hasRegionToDisplay ;
        }

        private void InitializeImageList()
        {
            m_imageList = new ImageList();
            m_imageList.Images.Add(BentleyRSSResourceManager.GetIconBitmapByName(@"StarOff", new System.Drawing.Size(16, 16)));
            m_imageList.Images.Add(BentleyRSSResourceManager.GetIconBitmapByName(@"Star", new System.Drawing.Size(16, 16)));
        }

        /// <summary>
        /// Depth-first walk that appends a copy of each checked descendant's Outline to m_feeds, so
        /// a checked child is saved even when its parent is not.
        /// </summary>
        private void WriteChildFeeds(TreeNode node)
        {
            if (null == node.Nodes || 0 >= node.Nodes.Count) return;
            foreach (TreeNode tn in node.Nodes)
            {
                if (tn.Checked)
                {
                    // Copy(false) decouples the saved outline from the node's Tag, which later
                    // list clicks keep editing.
                    m_feeds.Outlines.Add((tn.Tag as Outline).Copy(false));
                }
                WriteChildFeeds(tn);
            }
        }

        /// <summary>
        /// Skipped in the designer, where the seed cannot be read. Each top-level seed outline
        /// becomes a root node keyed and labelled by its Text.
        /// </summary>
        private void ReadRssManifestSeed()
        {
            if (this.DesignMode) return;
            RSSManifestSeed rssManifestSeed = Utilities.DeserializeRssManifestSeed();
            if (rssManifestSeed == null || rssManifestSeed.Outlines.Count < 1) return;

            foreach (Outline outline in rssManifestSeed.Outlines)
            {
                // Copy earlier before xml serialization/deserialization not consistent
                if (!m_seedFeeds.ContainsKey(outline.Text))
                {
                    // The copy is taken before Region and Category are blanked below, so the seed
                    // entry still lists every option.
                    m_seedFeeds.Add(outline.Text, outline.Copy(false));                
                }
                TreeNode node = productTree.Nodes.Add(outline.Text, outline.Text);
                // Blanking these makes the Tag outline start with no chosen regions or categories,
                // which the list-building code treats as all of them when the node is checked.
                outline.Region = "";
                outline.Category = "";
                //Insert the outline into tag of the node display;
                node.Tag = outline;

                ReadChildOutline(outline, node);
            }
        }

        /// <summary>
        /// Recursive counterpart for child outlines, applying the same seed copy, blanking and Tag
        /// setup at every depth.
        /// </summary>
        private void ReadChildOutline(Outline outline, TreeNode node)
        {
            if (0 < outline.Outlines.Count)
            {
                foreach (Outline o in outline.Outlines)
                {
                    // Copy earlier before xml serialization/deserialization not consistent
                    if (!m_seedFeeds.ContainsKey(o.Text))
                    {
                        m_seedFeeds.Add(o.Text, o.Copy(false));
                    }
                    TreeNode tn = node.Nodes.Add(o.Text, o.Text);
                    o.Region = "";
                    o.Category = "";
                    tn.Tag = o;
                    ReadChildOutline(o, tn);
                }
            }
        }

        /// <summary>
        /// Rebuilds m_feeds from the tree in tree order, with each checked root followed by its
        /// checked descendants.
        /// </summary>
        private void UpdateButton_Click(object sender, EventArgs e)
        {
            m_feeds.Outlines.Clear();
            foreach (TreeNode node in productTree.Nodes)
            {
                if (node.Checked)
                {
                    m_feeds.Outlines.Add((node.Tag as Outline).Copy(false));
                }
                WriteChildFeeds(node);
            }
            // With nothing checked it shows a localized message and returns before saving, storing
            // the setting or raising the event.
            if (1 > m_feeds.Outlines.Count) 
            {
                MessageBox.Show(BentleyRSSResourceManager.GetLocalizedString(@"NoFeedsSubscribed"));
                return;
            }
            // The head's modified time is stamped just before serialization so the saved file
            // records this apply.
            m_feeds.OpmlHead.ModifiedTime = DateTime.Now;
            Utilities.SerializeToXML(m_feeds);
            if (Utilities.SettingsProvider != null)
            {
                Utilities.SettingsProvider.OpenReaderOnLoad = isOpenReaderCheckBox.Checked;
            }
            if (UpateButtonClicked != null)
            {
                UpateButtonClicked(this, EventArgs.Empty);
            }
        }

        private void CloseButton_Click(object sender, EventArgs e)
        {
            if (CloseButtonClicked != null)
            {
                CloseButtonClicked(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Handles only the move to checked, ticking every item. The count test skips the loop when
        /// all items are already checked, as when the generate methods set the box after building a
        /// fully checked list.
        /// </summary>
        private void AllCategoriesCB_CheckedChanged(object sender, EventArgs e)
        {
            if (CheckState.Checked == allCategoryCheckBox.CheckState &&
                categoryCheckedListBox.CheckedItems.Count < categoryCheckedListBox.Items.Count)
            {
                for (int index = 0; index < categoryCheckedListBox.Items.Count; ++index)
                {
                    categoryCheckedListBox.SetItemChecked(index, true);
                }
            }
        }

        /// <summary>
        /// Unchecking every item is tied to Click, a user action, and not to CheckedChanged. The
        /// ItemCheck handlers clear this box in code whenever one item is unchecked, and that must
        /// not clear the rest.
        /// </summary>
        private void AllCategoryCheckBox_Click(object sender, EventArgs e)
        {
            // CheckBox toggles its state before raising Click, so this reads the new state.
            if (allCategoryCheckBox.CheckState == CheckState.Unchecked)
            {
                for (int index = 0; index < categoryCheckedListBox.Items.Count; ++index)
                {
                    categoryCheckedListBox.SetItemChecked(index, false);
                }
            }
        }

        /// <summary>
        /// Region counterpart of AllCategoriesCB_CheckedChanged, with the same guard against a
        /// redundant loop.
        /// </summary>
        private void AllRegionCB_CheckedChanged(object sender, EventArgs e)
        {
            if (CheckState.Checked == allRegionCheckBox.CheckState &&
                regionCheckedListBox.CheckedItems.Count < regionCheckedListBox.Items.Count)
            {
                for (int index = 0; index < regionCheckedListBox.Items.Count; ++index)
                {
                    regionCheckedListBox.SetItemChecked(index, true);
                }
            }
        }

        /// <summary>
        /// Region counterpart of AllCategoryCheckBox_Click, only unchecking items after a user
        /// click.
        /// </summary>
        private void AllRegionCheckBox_Click(object sender, EventArgs e)
        {
            if (allRegionCheckBox.CheckState == CheckState.Unchecked)
            {
                for (int index = 0; index < regionCheckedListBox.Items.Count; ++index)
                {
                    regionCheckedListBox.SetItemChecked(index, false);
                }
            }
        }

        /// <summary>
        /// Swaps the star icon to follow the check state; this fires for code-driven changes too,
        /// such as those in SetChildNodeStatus.
        /// </summary>
        private void ProductTree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            if (e.Node.Checked)
            {
                e.Node.ImageIndex = 1;
                e.Node.SelectedImageIndex = 1;
            }
            else
            {
                e.Node.ImageIndex = 0;
                e.Node.SelectedImageIndex = 0;
            }
        }
        /// <summary>
        /// Any click selects the node and rebuilds its lists; a click on the icon also toggles the
        /// check.
        /// </summary>
        private void ProductTreeNode_Click(object sender, TreeNodeMouseClickEventArgs e)
        {
            productTree.SelectedNode = e.Node;
 
            Rectangle r = e.Node.Bounds;
            // The 16-pixel strip left of the label bounds is where the 16x16 star is drawn. For
            // bounds X 40, a click with X from 25 to 39 counts as a hit on the icon.
            if( r.X - 16 < e.X && e.X  < e.Node.Bounds.X )
            {        
                if (!e.Node.Checked)
                {
                    e.Node.Checked = true;
                    // The new state spreads to every descendant, so a product and all its
                    // sub-feeds are checked or cleared together.
                    foreach (TreeNode node in productTree.SelectedNode.Nodes)
                    {
                        node.Checked = true;
                        //Recursion until no child nodes
                        SetChildNodeStatus(node, true);
                    }
                }
                else
                {
                    e.Node.Checked = false;
                    foreach (TreeNode node in productTree.SelectedNode.Nodes)
                    {
                        node.Checked = false;
                        SetChildNodeStatus(node, false);
                    }
                }
            }
            // Lists are rebuilt after the toggle because the generate methods check items only
            // when the node is checked.
            if (!GenerateCheckedLists(e.Node))
                splitContainer2.Panel2Collapsed = true;
            else
                splitContainer2.Panel2Collapsed = false;
        }

        /// <summary>
        /// Sets isChecked on every descendant below node, but not on node itself.
        /// </summary>
        private void SetChildNodeStatus(TreeNode node, bool isChecked)
        {
            if (0 < node.Nodes.Count)
            {
                foreach (TreeNode tn in node.Nodes)
                {
                    tn.Checked = isChecked;
                    SetChildNodeStatus(tn, isChecked);
                }
            }
        }

        /// <summary>
        /// ItemCheck fires before the item changes, so CheckedItems.Count still holds the old count
        /// throughout this handler.
        /// </summary>
        private void Category_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            if( null == productTree.SelectedNode)
                return;

            if (0 > e.Index || null == categoryCheckedListBox.Items[e.Index])
                return;

            if (e.NewValue == CheckState.Unchecked)
                allCategoryCheckBox.CheckState = CheckState.Unchecked;
            else
            {
                // With 4 items and 3 already checked, checking the fourth makes all checked, so
                // the all box is set.
                if (categoryCheckedListBox.CheckedItems.Count == categoryCheckedListBox.Items.Count - 1)
                    allCategoryCheckBox.CheckState = CheckState.Checked;
                else
                    allCategoryCheckBox.CheckState = CheckState.Unchecked;
            }

            // Unchecking the only checked category while no region is checked leaves nothing
            // selected, so the product node is unchecked as well.
            if (e.NewValue == CheckState.Unchecked && 1 >= categoryCheckedListBox.CheckedItems.Count && 1 > regionCheckedListBox.CheckedItems.Count)
            {
                productTree.SelectedNode.Checked = false;
            }
            
            // Checking a category on an unchecked node, with at most one category already checked,
            // checks the node again.
            if (!productTree.SelectedNode.Checked && CheckState.Checked == e.NewValue && 1 >= categoryCheckedListBox.CheckedItems.Count )
            {
                productTree.SelectedNode.Checked = true;
            }

            // Display text is turned back into the code stored in the Outline; text with no
            // mapping is stored as it is.
            string category = categoryCheckedListBox.Items[e.Index].ToString();
            if (RssFeedTool.CategoryMap.ContainsKey(category))
                category = RssFeedTool.CategoryMap[category];//Replace abbreviation text with category code
            Outline o = productTree.SelectedNode.Tag as Outline;
            
            // Adds the code to the node's comma-separated Category unless the string already
            // contains it.
            if (CheckState.Checked == e.NewValue )
            {
                if( !string.IsNullOrEmpty(o.Category) )
                {
                    if( ! o.Category.Contains(category) )
                        o.Category += "," + category;
                }
                else
                {
                    o.Category = category;
                }
            }
            else
            {
                if (!string.IsNullOrEmpty(o.Category))
                {
                    // Removes the first occurrence with its comma. For "A,B,C", removing B finds
                    // index 2 and removes 2 characters from index 1, giving "A,C"; removing A
                    // gives "B,C"; a lone "A" becomes empty.
                    int index = o.Category.IndexOf(category);
                    if (0 > index)
                        return;
                    else if (0 == index)
                    {
                        if( o.Category.Length > category.Length )
                            o.Category = o.Category.Remove(0, category.Length+1);
                        else
                            o.Category = o.Category.Remove(0, category.Length);

                    }
                    else
                    {
                        o.Category = o.Category.Remove(index-1, category.Length+1);
                    }
                }
            }
        }

        /// <summary>
        /// Region counterpart of Category_ItemCheck, likewise running before the item's state
        /// changes.
        /// </summary>
        private void Region_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            if( null == productTree.SelectedNode )
                return;

            if (0 > e.Index || regionCheckedListBox.Items[e.Index] == null)
                return;

            if (e.NewValue == CheckState.Unchecked)
                allRegionCheckBox.CheckState = CheckState.Unchecked;
            else
            {
                if (regionCheckedListBox.CheckedItems.Count == regionCheckedListBox.Items.Count - 1)
                    allRegionCheckBox.CheckState = CheckState.Checked;
                else
                    allRegionCheckBox.CheckState = CheckState.Unchecked;
            }

            if ( e.NewValue == CheckState.Unchecked && 1 >= regionCheckedListBox.CheckedItems.Count && 1 > categoryCheckedListBox.CheckedItems.Count)
            {
                productTree.SelectedNode.Checked = false;
            }
            
            // Here the node is checked again only when no region was already checked, which is
            // stricter than the category handler's test.
            if (!productTree.SelectedNode.Checked && CheckState.Checked == e.NewValue && 1 > regionCheckedListBox.CheckedItems.Count)
            {
                productTree.SelectedNode.Checked = true;
            }

            // RegionMap gives a RegionCode, and its ToString text is what the Outline's Region
            // string stores.
            string region = regionCheckedListBox.Items[e.Index].ToString();
            if (RssFeedTool.RegionMap.ContainsKey(region))
                region = RssFeedTool.RegionMap[region].ToString();//Replace text with Region code
            Outline o = productTree.SelectedNode.Tag as Outline;
            if (CheckState.Checked == e.NewValue)
            {
                if (!string.IsNullOrEmpty(o.Region))
                {
                    if (!o.Region.Contains(region))
                        o.Region += "," + region;
                }
                else
                {
                    o.Region = region;
                }
            }
            else 
            {
                if (!string.IsNullOrEmpty(o.Region))
                {
                    // Same removal rule as for categories: for "X,Y", removing Y at index 2
                    // removes 2 characters from index 1, leaving "X".
                    int index = o.Region.IndexOf(region);
                    if (0 > index)
                        return;
                    else if (0 == index)
                    {
                        if (o.Region.Length > region.Length)
                            o.Region = o.Region.Remove(0, region.Length+1);
                        else
                            o.Region = o.Region.Remove(0, region.Length);
                    }
                    else
                    {
                        o.Region = o.Region.Remove(index-1, region.Length+1);
                    }
                }
            }
        }

    }
}
