using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Bentley.GeoCoordinates;
using Bentley.GeoCoordinates.Cartographic;
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>010: the selector panels: library tree and favorites, search, ellipsoid editing.</summary>
    public class GeoCoordinatesTests
    {
        internal static IEnumerable<T> Find<T>(Control parent) where T : Control
        {
            foreach (Control child in parent.Controls)
            {
                if (child is T)
                    yield return (T)child;
                foreach (T found in Find<T>(child))
                    yield return found;
            }
        }

        /// <summary>The node reached through the texts given (a member by its key name), expanding on the way.</summary>
        internal static TreeNode Node(TreeView tree, params string[] path)
        {
            TreeNodeCollection nodes = tree.Nodes;
            TreeNode node = null;
            foreach (string text in path)
            {
                node = nodes.Cast<TreeNode>().First(n => n.Text == text || n.Text.StartsWith(text + " - "));
                node.Expand();
                nodes = node.Nodes;
            }
            return node;
        }

        static string Favorites()
        {
            string path = Path.Combine(Path.GetTempPath(), "gcsfav-" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(path, "<Organization xmlns=\"GCSLibrary.01.00\"><Root><Name>Favorites</Name><Members>LL84</Members>" +
                "<Groups><Name>Colorado</Name><Description>Front range</Description><Members>UTM83-13</Members><Members>CO83-C</Members></Groups></Root></Organization>");
            return path;
        }

        [Fact]
        public void SelectsFromFavoritesAndLibraryTree()
        {
            using (Form host = new Form())
            using (GCSSelectionPanel panel = new GCSSelectionPanel(new BaseGeoCoordinateSystem("CO83-C"), Favorites(), host, null, true, true, true, null, null))
            {
                TreeView tree = Find<TreeView>(panel).First();
                Assert.Equal(new[] { "Favorites", "System Library", "User Library" }, tree.Nodes.Cast<TreeNode>().Select(n => n.Text));
                Assert.StartsWith("CO83-C - ", tree.SelectedNode.Text);                 // the initial selection, inside the group
                Assert.Equal("Colorado", tree.SelectedNode.Parent.Text);
                Assert.Equal("CO83-C", panel.SelectedGCS.Name);

                tree.SelectedNode = Node(tree, "System Library", "UTM84", "UTM84-13N");
                Assert.Equal("UTM84-13N", panel.SelectedGCS.Name);
                tree.SelectedNode = Node(tree, "System Library", "UTM84");            // a group selects nothing
                Assert.Null(panel.SelectedGCS);
            }
        }

        [Fact]
        public void FilterHidesSystemsAndMissingFavoritesFileIsCreated()
        {
            string path = Path.Combine(Path.GetTempPath(), "gcsfav-" + Guid.NewGuid().ToString("N") + ".xml");
            using (Form host = new Form())
            using (GCSSelectionPanel panel = new GCSSelectionPanel(null, path, host, null, true, true, true, null, gcs => gcs.Group == "LL"))
            {
                TreeView tree = Find<TreeView>(panel).First();
                Assert.Equal("Favorites", tree.Nodes[0].Text);
                Assert.True(File.Exists(path));
                Assert.Empty(Node(tree, "System Library", "UTM84").Nodes);
                Assert.Equal(5, Node(tree, "System Library", "LL").Nodes.Count);
                Assert.Null(panel.SelectedGCS);
            }
        }

        [Fact]
        public void SearchFindsByKeywords()
        {
            Func<string[], bool, string[]> find = (words, anyWord) =>
                new LibrarySearcher().FindInLibrary(words, anyWord, null, null).Select(g => g.Name).ToArray();
            Assert.Equal(new[] { "CO83-C", "CO-C" }, find(new[] { "colorado" }, true));
            Assert.Equal(new[] { "UTM84-13N", "UTM83-13", "UTM27-13" }, find(new[] { "UTM", "13", "" }, false));
            Assert.Equal(new[] { "CO83-C", "TX83-C" }, find(new[] { "26954", "32139" }, true));    // EPSG codes
            Assert.Empty(find(new[] { "colorado", "texas" }, false));
            Assert.Empty(new LibrarySearcher().FindInLibrary(new[] { "colorado" }, true, (percent, user) => true, null));    // stopped
        }

        [Fact]
        public void SearchTabListsSelectsAndAddsToFavorites()
        {
            string favorites = Favorites();
            using (Form host = new Form())
            using (GCSSelectionPanel panel = new GCSSelectionPanel(null, favorites, host, null, true, true, true, null, null))
            {
                host.Controls.Add(panel);
                host.Show();
                Find<TabControl>(panel).First().SelectedIndex = 1;
                Find<TextBox>(panel).First().Text = "texas";
                Find<Button>(panel).First(b => b.Text == "Find Now").PerformClick();
                ListView list = Find<ListView>(panel).First(l => l.Columns.Count == 7);
                DateTime end = DateTime.Now.AddSeconds(20);
                while (list.Items.Count == 0 && DateTime.Now < end)
                    Application.DoEvents();
                Assert.Equal(new[] { "TX83-C", "TX-C" }, list.Items.Cast<ListViewItem>().Select(i => i.Text));
                list.Items[1].Selected = true;
                Assert.Equal("TX-C", panel.SelectedGCS.Name);
                Find<Button>(panel).First(b => b.Text == "Add to Favorites").PerformClick();
                panel.WriteOrganizationFiles();
                host.Close();
            }
            using (Form host = new Form())
            using (GCSSelectionPanel panel = new GCSSelectionPanel(null, favorites, host, null, true, true, true, null, null))
            {
                TreeView tree = Find<TreeView>(panel).First();
                Assert.Equal(new[] { "Colorado", "LL84", "TX-C" }, Node(tree, "Favorites").Nodes.Cast<TreeNode>().Select(n => n.Text.Split(' ')[0]));
                Assert.Equal(2, Node(tree, "Favorites", "Colorado").Nodes.Count);
            }
        }

        /// <summary>Answers the edit form as a user would: types the values and presses OK.</summary>
        class TypingFormProvider : DefaultHostFormProvider
        {
            public string[] Values;
            public override DialogResult ShowModal(Form form)
            {
                TextBox[] boxes = Find<TextBox>(form).ToArray();
                for (int i = 0; i < Values.Length; i++)
                    boxes[i].Text = Values[i];
                form.Shown += delegate { Find<Button>(form).First(b => b.Text == "OK").PerformClick(); };
                return form.ShowDialog();
            }
        }

        [Fact]
        public unsafe void NewEllipsoidIsEditedIntoTheUserLibrary()
        {
            string name = "TEST-" + Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant();
            TypingFormProvider provider = new TypingFormProvider { Values = new[] { name, "Test sphere-ish", "tests", "6378000", "6357000" } };
            using (Form host = new Form())
            using (EllipsoidEditingPanel panel = new EllipsoidEditingPanel(host, provider, null, Library.UserLibrary, "tests"))
            {
                TreeView tree = Find<TreeView>(panel).First();
                tree.SelectedNode = Node(tree, "System Library", "WGS84");
                Find<Button>(panel).First(b => b.Text == "New").PerformClick();
                Assert.Equal(name, tree.SelectedNode.Text);
                Assert.Equal("User Library", tree.SelectedNode.Parent.Text);
                Assert.True(panel.NeedGCSReload);
            }
            GeoEllipsoid saved = Library.GetEllipsoids(Library.UserLibrary).Single(e => e.Name == name);
            Assert.Equal(6378000, saved.EquatorialRadius);
            Assert.Equal(6357000, saved.PolarRadius);
            Assert.Equal("Test sphere-ish", saved.Description);
        }
    }
}
