using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Bentley.GeoCoordinates;

namespace Examples
{
    /// <summary>
    /// 010: searches the library for the keywords, then shows the selector (BaseSelectorForm) on the
    /// favorites file (written with a group if missing) for the given seconds, as a user would: on the
    /// library tab, or with "search" typed into the search tab; with "ellipsoids" it shows the ellipsoid
    /// editing panel instead. Prints the selection and the favorites file as saved.
    /// </summary>
    public static class Part010
    {
        public static int Run(string[] args)
        {
            string favorites = args.Length > 0 && args[0] != "-" ? args[0] : Path.Combine(Path.GetTempPath(), "part010-favorites.xml");
            int seconds = args.Length > 1 ? int.Parse(args[1], CultureInfo.InvariantCulture) : 10;
            string mode = args.Length > 2 ? args[2] : "library";
            string[] words = args.Length > 3 ? args.Skip(3).ToArray() : new[] { "UTM", "13" };

            if (!File.Exists(favorites))
                File.WriteAllText(favorites,
                    "<Organization xmlns=\"GCSLibrary.01.00\"><Root><Name>Favorites</Name><Description /><Members>LL84</Members>" +
                    "<Groups><Name>Colorado</Name><Description>Front range</Description><Members>UTM83-13</Members><Members>CO83-C</Members></Groups></Root></Organization>");

            List<BaseGeoCoordinateSystem> found = new LibrarySearcher().FindInLibrary(words, false, (percent, user) => false, null);
            Console.WriteLine("search for all of '{0}': {1}", string.Join(" ", words), string.Join(", ", found.Select(g => g.Name)));

            if (mode == "ellipsoids")
            {
                using (Form host = new Form { Text = "Ellipsoids", ClientSize = new System.Drawing.Size(450, 450) })
                unsafe
                {
                    host.Controls.Add(new EllipsoidEditingPanel(host, new DefaultHostFormProvider(), null, Bentley.GeoCoordinates.Cartographic.Library.UserLibrary, "part010"));
                    Part004.CloseFormsAfter(seconds);
                    host.ShowDialog();
                }
                return 0;
            }

            using (BaseSelectorForm selector = new BaseSelectorForm("Select a coordinate system", new BaseGeoCoordinateSystem("CO83-C"), favorites))
            {
                if (mode == "search")
                    selector.Shown += delegate
                    {
                        Find<TabControl>(selector).First().SelectedIndex = 1;
                        Find<TextBox>(selector).First().Text = string.Join(" ", words);
                        Find<Button>(selector).First(b => b.Text == "Find Now").PerformClick();
                    };
                Part004.CloseFormsAfter(seconds);
                DialogResult result = selector.ShowDialog();
                BaseGeoCoordinateSystem selected = selector.SelectedGCS;
                Console.WriteLine("dialog {0}; selected {1}", result, selected == null ? "nothing" : selected.Name + " - " + selected.Description);
                selector.SaveFavorites();
            }
            Console.WriteLine("favorites file {0}:", favorites);
            Console.WriteLine(File.ReadAllText(favorites));
            return 0;
        }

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
    }
}
