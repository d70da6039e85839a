using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Bentley.GeoCoordinates.Cartographic;

namespace Bentley.GeoCoordinates
    {
    /// <summary>
    /// Finds the coordinate systems of the libraries whose key name, description, group, projection,
    /// units, datum, ellipsoid or EPSG code hold any (or all) of the words searched for.
    /// </summary>
    public class LibrarySearcher : IDisposable
        {
        /// <param name="progress">Told the percentage done; returning true stops the search.</param>
        public unsafe List<BaseGeoCoordinateSystem> FindInLibrary (string[] words, bool anyWord, SearchProgressDelegate progress, object userObject)
            {
            List<BaseGeoCoordinateSystem> found = new List<BaseGeoCoordinateSystem>();
            string[] tokens = words.Where (w => w.Length > 0).Select (w => w.ToUpperInvariant()).ToArray();
            if (0 == tokens.Length)
                return found;

            List<string> keys = new List<string>();
            keys.AddRange (Library.GetMemberNames (Library.SystemLibrary));
            keys.AddRange (Library.GetMemberNames (Library.UserLibrary));
            for (int i = 0; i < keys.Count; i++)
                {
                if (null != progress && 0 == i % 20 && progress ((uint)(100 * i / keys.Count), userObject))
                    break;
                BaseGeoCoordinateSystem gcs = new BaseGeoCoordinateSystem (keys[i]);
                int epsg = gcs.GetEPSGCode (true);
                string text = string.Join (" ", gcs.Name, gcs.Description, gcs.Group, gcs.Projection, gcs.Units, gcs.DatumName,
                                           gcs.EllipsoidName, 0 == epsg ? "" : epsg.ToString (CultureInfo.InvariantCulture)).ToUpperInvariant();
                bool match = anyWord ? tokens.Any (t => text.Contains (t)) : tokens.All (t => text.Contains (t));
                if (match)
                    found.Add (gcs);
                else
                    gcs.Dispose();
                }
            if (null != progress)
                progress (100, userObject);
            return found;
            }

        public void Dispose ()
            {
            }
        }
    }
