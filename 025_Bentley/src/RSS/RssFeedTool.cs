/*
 * Builds localized lookup tables between display strings and region or category codes, parses the
 * category strings of feed items into version, category, old-category and region parts, and
 * decides whether an item applies to the host version. Every map is a static field built lazily by
 * its property or all at once by Initialize, which alone sets the flag that
 * GetCategoryDisplayString checks. The host version comes from a native call the first time
 * SystemVersion is read while it is all zero. Version filtering runs from IsDislayItem or
 * IsDisplayVersion down to CompareWithMarker, which parses a dotted version and compares
 * SystemVersion against it.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Web;
using Bentley.RSS.Support;
using System.Runtime.InteropServices;

namespace Bentley.RSS
{
    /// <summary>
    /// All members are static, so the maps and the cached version are shared by every caller in the
    /// process.
    /// </summary>
    public class RssFeedTool
    {
        /// <summary>
        /// Cached host version; the default of zero in all four fields is what SystemVersion treats
        /// as not yet fetched.
        /// </summary>
        private static VersionNumber s_systemVersion;
        /// <summary>
        /// Explicit offsets place the four 16-bit fields at bytes 0, 2, 4 and 6, an 8-byte layout
        /// that the native call fills in by reference.
        /// </summary>
        [StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)]
        public struct VersionNumber
        {
            /// <summary>
            /// Field order is also the significance order CompareVersionNumber uses: release weighs
            /// most and subMinor least.
            /// </summary>
            [FieldOffset(0)]
            public UInt16 release;
            [FieldOffset(2)]
            public UInt16 major;
            [FieldOffset(4)]
            public UInt16 minor;
            [FieldOffset(6)]
            public UInt16 subMinor;
        }

        /// <summary>
        /// Native export that fills the version struct and a development value; if ustation.dll
        /// cannot be found, the first read of SystemVersion throws DllNotFoundException.
        /// </summary>
        [DllImport("ustation.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        internal extern static void mdlVersion_getVersionNumbers(ref VersionNumber versionNumber, ref Int32 development);

        /// <summary>
        /// Localized display string to code name, covering the five old codes C0 to C4 and the six
        /// new codes GE, CR, VR, NE, ED and RP.
        /// </summary>
        static private Dictionary<string, string> s_categoriesMap = null;
        /// <summary>
        /// Reverse of s_categoriesMap, keyed by the enum member name from ToString, such as "GE".
        /// </summary>
        static private Dictionary<string, string> s_categoryCodeMap = null;
        /// <summary>
        /// Localized region name to RegionCode for R0 to R9.
        /// </summary>
        static private Dictionary<string, RegionCode> s_regionMap = null;
        /// <summary>
        /// Reverse of s_regionMap; both maps are filled from the same ten resource keys.
        /// </summary>
        static private Dictionary<RegionCode, string> s_regionCodeMap = null;
        /// <summary>
        /// Old code name to new code name; GetCategoryDisplayString consults it before looking up
        /// display text.
        /// </summary>
        static private Dictionary<string, string> s_old2NewCategoryMap = null;
        /// <summary>
        /// Set only by Initialize; maps built lazily through the properties leave it false, so a
        /// later Initialize rebuilds every map.
        /// </summary>
        static private bool s_isInitialized = false;

        #region Public methods and properties

        /// <summary>
        /// Category code old format conversion map
        /// </summary>
        public static Dictionary<string, string> Old2NewCategoryMap
        {
            get
            {
                // Built on first access; later reads return the same dictionary instance, so a
                // caller that changes it changes it for every reader until Initialize replaces it.
                if (null == s_old2NewCategoryMap)
                {
                    InitializeOld2NewCategoryMap();
                }
                return s_old2NewCategoryMap;
            }
        }

        /// <summary>
        /// Region display string to RegionCode Map
        /// </summary>
        public static Dictionary<string, RegionCode> RegionMap
        {
            get
            {
                if (null == s_regionMap)
                {
                    InitializeRegionMap();
                }
                return s_regionMap;
            }
        }
        /// <summary>
        /// RegionCode to Region Display String map
        /// </summary>
        public static Dictionary<RegionCode, string> RegionCodeMap
        {
            get
            {
                if (null == s_regionCodeMap)
                {
                    InitializeRegionCodeMap();
                }
                return s_regionCodeMap;
            }
        }

        /// <summary>
        /// System Version Number
        /// </summary>
        public static VersionNumber SystemVersion
        {
            get
            {
                if (0 == s_systemVersion.release && 0 == s_systemVersion.major
                    && 0 == s_systemVersion.minor && 0 == s_systemVersion.subMinor)
                {
                    // The development output is received but never used; only the version struct
                    // is kept.
                    int development = -1;
                    // Writes straight into the static cache by reference, so the native call
                    // happens once, unless it leaves every field zero, in which case each read
                    // calls it again.
                    mdlVersion_getVersionNumbers(ref s_systemVersion, ref development);
                }
                return s_systemVersion;
            }
            set
            {
                // Overrides the cached version; after any nonzero value is stored here, reads no
                // longer call the native library.
                s_systemVersion = value;
            }
        }
        /// <summary>
        /// Category Display String to CategoryCode Map
        /// </summary>
        public static Dictionary<string, string> CategoryMap
        {
            get
            {
                if (null == s_categoriesMap)
                {
                    InitializeCategoryMap();
                }
                return s_categoriesMap;
            }
        }
        /// <summary>
        /// CategoryCode to Display String Map
        /// </summary>
        public static Dictionary<string, string> CategoryCodeMap
        {
            get
            {
                if (null == s_categoryCodeMap)
                {
                    InitializeCategoryCodeMap();
                }
                return s_categoryCodeMap;
            }
        }

        /// <summary>
        /// Initialize Resource objects
        /// </summary>
        public static void Initialize()
        {
            // Returns at once after the first complete run.
            if (true == s_isInitialized)
                return;

            // Each map is rebuilt here even if a property built it already, so references handed
            // out earlier keep pointing to the old dictionaries.
            InitializeOld2NewCategoryMap();
            InitializeCategoryMap();
            InitializeCategoryCodeMap();
            InitializeRegionMap();
            InitializeRegionCodeMap();

            s_isInitialized = true;
        }

        /// <summary>
        /// Initialize Region information
        /// </summary>
        private static void InitializeRegionMap()
        {
            // Add throws ArgumentException if two resource strings localize to the same text, so
            // the ten region names must differ in every language.
            s_regionMap = new Dictionary<string, RegionCode>();
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R0"), RegionCode.R0);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R1"), RegionCode.R1);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R2"), RegionCode.R2);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R3"), RegionCode.R3);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R4"), RegionCode.R4);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R5"), RegionCode.R5);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R6"), RegionCode.R6);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R7"), RegionCode.R7);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R8"), RegionCode.R8);
            s_regionMap.Add(BentleyRSSResourceManager.GetLocalizedString("RegionCode_R9"), RegionCode.R9);
        }

        /// <summary>
        /// Initialize RegionCode Map information
        /// </summary>
        private static void InitializeRegionCodeMap()
        {
            // Keyed by enum member, so this map cannot collide; it is the inverse of s_regionMap
            // as long as the localized names are distinct.
            s_regionCodeMap = new Dictionary<RegionCode, string>();
            s_regionCodeMap.Add(RegionCode.R0, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R0"));
            s_regionCodeMap.Add(RegionCode.R1, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R1"));
            s_regionCodeMap.Add(RegionCode.R2, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R2"));
            s_regionCodeMap.Add(RegionCode.R3, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R3"));
            s_regionCodeMap.Add(RegionCode.R4, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R4"));
            s_regionCodeMap.Add(RegionCode.R5, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R5"));
            s_regionCodeMap.Add(RegionCode.R6, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R6"));
            s_regionCodeMap.Add(RegionCode.R7, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R7"));
            s_regionCodeMap.Add(RegionCode.R8, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R8"));
            s_regionCodeMap.Add(RegionCode.R9, BentleyRSSResourceManager.GetLocalizedString("RegionCode_R9"));
        }

        /// <summary>
        /// Initialize Product-Category Map
        /// </summary>
        private static void InitializeOld2NewCategoryMap()
        {
            // Keys and values are enum member names; for example, the key "C1" maps to "RP" and
            // "C2" maps to "NE".
            s_old2NewCategoryMap = new Dictionary<string, string>();
            s_old2NewCategoryMap.Add(CategoryCode.C0.ToString(), CategoryCode.GE.ToString());
            s_old2NewCategoryMap.Add(CategoryCode.C1.ToString(), CategoryCode.RP.ToString());
            s_old2NewCategoryMap.Add(CategoryCode.C2.ToString(), CategoryCode.NE.ToString());
            s_old2NewCategoryMap.Add(CategoryCode.C3.ToString(), CategoryCode.ED.ToString());
            s_old2NewCategoryMap.Add(CategoryCode.C4.ToString(), CategoryCode.CR.ToString());
        }

        /// <summary>
        /// Initialize Category Products
        /// </summary>
        private static void InitializeCategoryMap()
        {
            // Eleven entries, five old codes and six new ones; Add throws if any two localized
            // names match, so an old and a new category cannot share a label.
            s_categoriesMap = new Dictionary<string, string>();

            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C0"), CategoryCode.C0.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C1"), CategoryCode.C1.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C2"), CategoryCode.C2.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C3"), CategoryCode.C3.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C4"), CategoryCode.C4.ToString());

            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_GE"), CategoryCode.GE.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_CR"), CategoryCode.CR.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_VR"), CategoryCode.VR.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_NE"), CategoryCode.NE.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_ED"), CategoryCode.ED.ToString());
            s_categoriesMap.Add(BentleyRSSResourceManager.GetLocalizedString("CategoryCode_RP"), CategoryCode.RP.ToString());
        }

        /// <summary>
        /// Initialize Category Map
        /// </summary>
        private static void InitializeCategoryCodeMap()
        {
            // Holds all eleven code names, so every value of s_old2NewCategoryMap, and every other
            // known name, has display text here.
            s_categoryCodeMap = new Dictionary<string, string>();

            s_categoryCodeMap.Add(CategoryCode.C0.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C0"));
            s_categoryCodeMap.Add(CategoryCode.C1.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C1"));
            s_categoryCodeMap.Add(CategoryCode.C2.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C2"));
            s_categoryCodeMap.Add(CategoryCode.C3.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C3"));
            s_categoryCodeMap.Add(CategoryCode.C4.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_C4"));
            s_categoryCodeMap.Add(CategoryCode.GE.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_GE"));
            s_categoryCodeMap.Add(CategoryCode.CR.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_CR"));
            s_categoryCodeMap.Add(CategoryCode.VR.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_VR"));
            s_categoryCodeMap.Add(CategoryCode.NE.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_NE"));
            s_categoryCodeMap.Add(CategoryCode.ED.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_ED"));
            s_categoryCodeMap.Add(CategoryCode.RP.ToString(), BentleyRSSResourceManager.GetLocalizedString("CategoryCode_RP"));
        }

        /// <summary>
        /// Get the display string of a category code
        /// </summary>
        public static string GetCategoryDisplayString(string codeStr)
        {
            // Ensures both maps read below exist; the fields are used directly rather than through
            // the lazy properties.
            if (!s_isInitialized)
            {
                Initialize();
            }

            // See if it is an old category code,
            string strCode = codeStr;
            // A null codeStr makes ContainsKey throw ArgumentNullException.
            if (s_old2NewCategoryMap.ContainsKey(codeStr))
            {
                // Example: "C2" becomes "NE", so an old code and its new equivalent show the same
                // display text.
                strCode = s_old2NewCategoryMap[codeStr];
            }

            // Code string is a category code, then returns its display string
            string strResult = s_categoryCodeMap[strCode];

            // The indexer above throws KeyNotFoundException for any name outside the eleven keys,
            // such as "C9" or lower-case "ge", since the default string comparer is
            // case-sensitive.
            return strResult;
        }

        /// <summary>
        /// If the string has at least two '$' or '%' markers (first and last marker positions
        /// differ), only the category is taken from its front; otherwise each ':' or ',' piece
        /// starting with 'C' becomes the category and one starting with '$' or '%' becomes the old
        /// category. Ref arguments that match nothing keep their incoming values.
        /// </summary>
        public static void ParseCategoryItem(ref string r_strCategory, ref string r_strOldCategory, string strCategoryFromFeed)
        {
            // Example: "C1,$2" splits to ["C1", "$2"]; with one marker the branch below is skipped
            // and the loop assigns category "C1" and old category "$2".
            string[] arrItems = strCategoryFromFeed.Split(':', ',');

            // Parse string
            if (strCategoryFromFeed.IndexOfAny(new char[] { '$', '%' })
                != strCategoryFromFeed.LastIndexOfAny(new char[] { '$', '%' }))
            {
                // Example: "GE:$1%2" has markers at positions 3 and 5 and splits to ["GE",
                // "$1%2"], so the category becomes "GE".
                if (1 < arrItems.Length)
                {
                    r_strCategory = arrItems[0].Trim();
                }
                else
                {
                    // Example: "GE$1$2" has no ':' or ',', splits here to ["GE", "1", "2"], and
                    // the category becomes "GE".
                    arrItems = strCategoryFromFeed.Split('$');
                    r_strCategory = arrItems[0].Trim();
                }
                return;
            }

            // Pieces are upper-cased but not trimmed, so a piece with a leading space matches
            // neither test; when several pieces match, the last one wins.
            foreach (string strIterm in arrItems)
            {
                string str = strIterm.ToUpper();
                if (str.StartsWith("C"))
                {
                    r_strCategory = str;
                }
                else if (str.StartsWith("$") || str.StartsWith("%"))
                {
                    r_strOldCategory = str;
                }
            }
        }

        /// <summary>
        /// Works like the three-argument overload but also reports a version and collects regions:
        /// every region is appended to the caller's regionList as "R" plus its number, skipping
        /// duplicates, so the list accumulates across calls that share it.
        /// </summary>
        public static void ParseCategoryItem(List<string> regionList, ref string r_strVersion, ref string r_strCategory, ref string r_strOldCategory, string strCategoryFromFeed)
        {
            // Overwrites the caller's value, so a string with no 'V' piece reports "VA", which
            // IsDisplayVersion treats as every version.
            r_strVersion = "VA";
            string[] arrItems = strCategoryFromFeed.Split(':', ',');

            // Parse string
            if (strCategoryFromFeed.IndexOfAny(new char[] { '$', '%' })
                != strCategoryFromFeed.LastIndexOfAny(new char[] { '$', '%' }))
            {
                if (1 < arrItems.Length)
                {
                    r_strCategory = arrItems[0].Trim();
                    // Example: "GE:$3$" gives arrItems[1] "$3$", which is trimmed of its markers
                    // to "3" and becomes region "R3".
                    string str = String.Format("R{0}", arrItems[1].Trim().Trim('$', '%'));
                    if (!regionList.Contains(str))
                    {
                        regionList.Add(str);
                    }
                }
                else
                {
                    // Example: "GE$4$" has no ':' or ',', splits here to ["GE", "4", ""], and
                    // gives category "GE" and region "R4".
                    arrItems = strCategoryFromFeed.Split('$', '%');
                    r_strCategory = arrItems[0].Trim();
                    // Splits on either marker; this branch only runs when marker positions differ,
                    // so at least one marker exists and the split has a second element.
                    string str = String.Format("R{0}", arrItems[1].Trim());
                    if (!regionList.Contains(str))
                    {
                        regionList.Add(str);
                    }
                }
                // The marker form returns without touching r_strOldCategory, and r_strVersion
                // stays "VA".
                return;
            }

            // Pieces are trimmed and upper-cased, then tested in the order V, C, R, '$' or '%';
            // for example, "VGE8.1,C2,R3" gives version "VGE8.1", category "C2" and region "R3".
            foreach (string strIterm in arrItems)
            {
                string str = strIterm.Trim().ToUpper();
                if (str.StartsWith("V"))
                {
                    r_strVersion = str;
                }
                else if (str.StartsWith("C"))
                {
                    r_strCategory = str;
                }
                else if (str.StartsWith("R") && !regionList.Contains(str))
                {
                    // A repeated R piece fails the condition above, falls through to the marker
                    // test, cannot match it, and is dropped.
                    regionList.Add(str);
                }
                else if (str.StartsWith("$") || str.StartsWith("%"))
                {
                    r_strOldCategory = str;
                }
            }
        }

        /// <summary>
        /// Accepts a single character, or two characters starting with R, r, '$' or '%'; longer
        /// strings give Invalid. Example: "R3" gives 3 and "$x" gives 0, because a failed TryParse
        /// sets the result to 0. "AB" or an empty string parses nothing and stays -1.
        /// </summary>
        internal static RegionCode GetRegionCode(string regionStr)
        {
            if (regionStr.Length > 2)
            {
                return RegionCode.Invalid;
            }

            int result = -1;
            if (1 == regionStr.Length)
            {
                // A failed TryParse sets result to 0, not -1, so a lone non-digit such as "x"
                // yields value 0.
                int.TryParse(regionStr, out result);
            }
            else if (regionStr.StartsWith("R", StringComparison.InvariantCultureIgnoreCase)
                || regionStr.StartsWith("$") || regionStr.StartsWith("%"))
            {
                int.TryParse(regionStr.Substring(1), out result);
            }

            // The enum cast is unchecked, so a number that has no named member still produces a
            // RegionCode value.
            return (RegionCode)result;
        }

        /// <summary>
        /// Example: "C4" gives 4, "$2" gives 2 and "7" gives 7; "GE" matches neither branch and
        /// stays -1.
        /// </summary>
        internal static CategoryCode GetCategoryCode(string categoryStr)
        {
            if (categoryStr.Length > 2)
            {
                return CategoryCode.Invalid;
            }

            int result = -1;
            // The prefix is tested before the length, so a lone "C", "$" or "%" parses an empty
            // string and yields 0.
            if (categoryStr.StartsWith("C", StringComparison.InvariantCultureIgnoreCase)
                || categoryStr.StartsWith("$") || categoryStr.StartsWith("%"))
            {
                int.TryParse(categoryStr.Substring(1), out result);
            }
            else if (1 == categoryStr.Length)
            {
                int.TryParse(categoryStr, out result);
            }

            // Unchecked cast; ParseOldCategory turns the result back into a name with ToString for
            // the map lookup.
            return (CategoryCode)result;
        }

        /// <summary>
        /// Determine if the category string has old product/version categories
        /// </summary>
        public static bool IsOldCategory(RSSItem item)
        {
            // True only for an item whose single category contains ':', ',' or '$'; a '%' alone
            // does not count. Example: ["C1,$2"] is old, while ["C1", "$2"] is not.
            return 1 == item.Categories.Count
                 && -1 < item.Categories[0].IndexOfAny(new char[] { ':', ',', '$' });
        }

        /// <summary>
        /// Convert product/version in the category string to category item
        /// </summary>
        public static string GetOldCategory(string categoryStr)
        {
            string strVersion = "";
            string strCategory = "";

            // By this overload's parameter order, strVersion receives the 'C' piece and
            // strCategory receives the '$' or '%' piece.
            RssFeedTool.ParseCategoryItem( ref strVersion, ref strCategory, categoryStr);
            string retStr = String.Format("{0},{1}", strVersion, strCategory);
            // Trim removes the comma left by an empty part; for example, "C1" alone formats as
            // "C1," and returns "C1".
            return retStr.Trim(new char[] { ',' });
        }

        /// <summary>
        /// Get display string of category for a given item
        /// Get string of category
        /// Get list of category item for each display version
        /// </summary>
        public static void GetDisplayRegionAndCategory(string categoryStr, List<string> categoryList, List<string> regionList)
        {
            string strVersion = "";
            string strCategory = "";
            string strOldCategory = "";

            // Regions in categoryStr are added to regionList during parsing, before the version
            // check below.
            ParseCategoryItem(regionList, ref strVersion, ref strCategory, ref strOldCategory, categoryStr);

            // If it is display version
            if (true == IsDisplayVersion(strVersion))
            {
                // Add New formatted category
                if (string.Empty != strCategory && !categoryList.Contains(strCategory))
                {
                    // Adds the raw code, such as "C2" or "$1", not its localized text.
                    categoryList.Add(strCategory);
                }

                // Add old formatted category
                if (string.Empty != strOldCategory && !categoryList.Contains(strOldCategory))
                {
                    categoryList.Add(strOldCategory);
                }
            }
            else
            {
                // A version that is not displayed empties both lists, including entries added by
                // earlier calls that used the same lists.
                categoryList.Clear();
                regionList.Clear();
            }
        }

        /// <summary>
        /// Parses like GetDisplayRegionAndCategory but adds localized display strings through
        /// ParseOldCategory; when the version is not displayed, the lists are left as they are,
        /// though regions appended during parsing stay.
        /// </summary>
        private static void AppendCategoryAndRegion(string categoryStr, List<string> categoryList, List<string> regionList)
        {
            string strVersion = "";
            string strCategory = "";
            string strOldCategory = "";

            // Parse category item
            ParseCategoryItem(regionList, ref strVersion, ref strCategory, ref strOldCategory, categoryStr);

            // If it is display version
            if (true == IsDisplayVersion(strVersion))
            {
                // Add old formatted category
                ParseOldCategory(strCategory, categoryList);
                // An old piece such as "$2" resolves through GetCategoryCode to the same number as
                // "C2", and AppendCategory keeps the shared text from being added twice.
                ParseOldCategory(strOldCategory, categoryList);
            }
        }

        private static void AppendOldCategory(string categoryStr, List<String> categoryList) 
        {
            // Region codes go into this local list, so the caller's state changes only in
            // categoryList.
            List<string> regionList = new List<string>();

            string strVersion = "";
            string strCategory = "";
            string strOldCategory = "";

            // Parse category item
            ParseCategoryItem(regionList, ref strVersion, ref strCategory, ref strOldCategory, categoryStr);

            // If it is display version
            if (true == IsDisplayVersion(strVersion))
            {
                // Add old formatted category
                ParseOldCategory(strCategory, categoryList);
                ParseOldCategory(strOldCategory, categoryList);
            }
        }

        /// <summary>
        /// Test if the given item has categories which is display version
        /// </summary>
        internal static bool IsDislayItem(RSSItem item)
        {
            // If it is old formatted category
            string[] arrVersionInfo = { "version", "eb" };

            // New category format
            foreach (string str1 in item.Categories)
            {
                // Only a category whose text after the last '.' is an integer is examined; for
                // example, "8.11" qualifies, while "news" has no '.' and is skipped.
                int index = str1.LastIndexOf('.');
                // TryParse overwrites index with the parsed number, which is why the first '.' is
                // looked up again on the next line.
                if ((0 < index) && (index < str1.Length) && int.TryParse(str1.Substring(index + 1), out index))
                {
                    index = str1.IndexOf('.');
                    if (0 < index && int.TryParse(str1.Substring(0, index), out index))
                    {
                        return CompareNewCategoryVersion(str1);
                    }

                    foreach (string str0 in arrVersionInfo)
                    {
                        if (str1.StartsWith(str0, StringComparison.InvariantCultureIgnoreCase))
                        {
                            // Example: "Version8.11" drops the seven-letter prefix and compares
                            // "8.11" the same way.
                            return CompareNewCategoryVersion(str1.Substring(str0.Length));
                        }
                    }

                    // A numeric-tailed category that fits none of these forms does not decide, and
                    // the loop moves on to the next category.
                    if (str1.StartsWith("v", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Example: for "VGE8.1", IsDisplayVersion reads the "VGE" marker and
                        // returns true when the system version is at least 8.1.0.0.
                        return IsDisplayVersion(str1);
                    }
                }
            }

            // Reached when no category decided, including an item with no categories.
            return true;
        }
        #endregion

        #region Private methods and properties
        /// <summary>
        /// Check if RSSItem has the newly defined Version.Category items
        /// If no categories defined, then the item is valid for all
        /// </summary>
        private static bool IsDisplayVersion(string strVersion)
        {
            // Null, empty or "VA"-prefixed versions show for every system version; otherwise every
            // marker test must pass, and a test whose marker is not a prefix passes on its own.
            if (string.IsNullOrEmpty(strVersion) || strVersion.StartsWith("VA"))
            {
                return true;
            }

            // A shorter marker can also match as a prefix: for "VGE8.1" the "VG" test strips only
            // "VG" and leaves "E8.1", whose parse throws and returns true, so the "VGE" test
            // decides the result.
            return CompareOldCategoryVersion(strVersion, "VGE") && CompareOldCategoryVersion(strVersion, "VLE")
                   && CompareOldCategoryVersion(strVersion, "VE") && CompareOldCategoryVersion(strVersion, "VG")
                   && CompareOldCategoryVersion(strVersion, "VL");
        }

        /// <summary>
        /// Compare two version numbers and return the comparison compareMarker
        /// </summary>
        private static VersionCompareMarker CompareVersionNumber(VersionNumber left, VersionNumber right)
        {
            // Left is always SystemVersion in this class's calls, so VE means the system version
            // equals the parsed one.
            if (   (left.release == right.release) && (left.major == right.major)
                && (left.minor == right.minor) && (left.subMinor == right.subMinor)
               )
            {
                return VersionCompareMarker.VE;
            }

            if (   (left.release < right.release)
                || (   (left.release == right.release) && (left.major < right.major)
                    || (   (left.release == right.release) && (left.major == right.major)
                        && (left.minor < right.minor)
                        || (   (left.release == right.release) && (left.major == right.major) 
                            && (left.minor == right.minor) && (left.subMinor < right.subMinor)
                           )
                       )
                   )
               )
            {
                return VersionCompareMarker.VL;
            }

            if (   (left.release > right.release)
                || ( (left.release == right.release) && (left.major > right.major)
                    || (   (left.release == right.release) && (left.major == right.major)
                        && (left.minor > right.minor)
                        || (   (left.release == right.release) && (left.major == right.major)
                            && (left.minor == right.minor) && (left.subMinor > right.subMinor)
                           )
                       )
                   )
               )
            {
                return VersionCompareMarker.VG;
            }

            return VersionCompareMarker.VN;
        }

        /// <summary>
        /// Compare a new formatted category version against the system version
        /// </summary>
        private static bool CompareNewCategoryVersion(string strVersion)
        {
            // Always uses "VL", so a new-format version shows the item only while the system
            // version is strictly lower than it.
            return CompareWithMarker(strVersion, "VL");
        }

        /// <summary>
        /// Determine if given category is valid or not against system product/version
        /// </summary>
        private static bool CompareOldCategoryVersion(string strVersion, string compareMarker)
        {
            // The comparison is case-sensitive, so a lower-case marker does not match here and the
            // test passes.
            if( ! strVersion.StartsWith(compareMarker) )
            {
                return true;
            }
            // Extract version
            string vers = strVersion.Substring(compareMarker.Length);
            // Example: "VLE10.2" with marker "VLE" passes "10.2", true when the system version is
            // at most 10.2.0.0.
            return CompareWithMarker(vers, compareMarker);
        }

        /// <summary>
        /// Parses vers as up to four dot-separated UInt16 parts, with missing parts left at 0, then
        /// tests SystemVersion according to how the marker ends. Empty input or any parse failure
        /// returns true, so a malformed constraint hides nothing.
        /// </summary>
        private static bool CompareWithMarker(string vers, string compareMarker)
        {
            if (1 > vers.Length)
            {
                return true;
            }

            VersionNumber versNum = new VersionNumber();
            try
            {
                string[] strArray = vers.Split('.');
                switch (strArray.Length)
                {
                    case 0:
                        {
                            return true;
                        }
                    case 1:
                        {
                            versNum.release = UInt16.Parse(strArray[0]);
                            break;
                        }
                    case 2:
                        {
                            versNum.release = UInt16.Parse(strArray[0]);
                            versNum.major = UInt16.Parse(strArray[1]);
                            break;
                        }
                    case 3:
                        {
                            versNum.release = UInt16.Parse(strArray[0]);
                            versNum.major = UInt16.Parse(strArray[1]);
                            versNum.minor = UInt16.Parse(strArray[2]);
                            break;
                        }
                    // Parts after the fourth are ignored; for example, "8.1.2.3.4" compares as
                    // 8.1.2.3.
                    case 4:
                    default:
                        {
                            versNum.release = UInt16.Parse(strArray[0]);
                            versNum.major = UInt16.Parse(strArray[1]);
                            versNum.minor = UInt16.Parse(strArray[2]);
                            versNum.subMinor = UInt16.Parse(strArray[3]);
                            break;
                        }
                }
            }
            catch (Exception)
            {
                // Non-digits, an empty part as in "8..1", a minus sign, or a value above 65535 all
                // throw during parsing, and any such failure counts as a match.
                return true;
            }

            // Order matters: "VGE" and "VLE" end in "E", not "G" or "L", so they skip the first
            // two tests, and they must reach the GE and LE tests before the plain "E" test.
            if (compareMarker.EndsWith("G"))
            {
                // True only when the system version is strictly greater than the parsed one.
                return VersionCompareMarker.VG == CompareVersionNumber(RssFeedTool.SystemVersion, versNum);
            }

            if (compareMarker.EndsWith("L"))
            {
                return VersionCompareMarker.VL == CompareVersionNumber(RssFeedTool.SystemVersion, versNum);
            }

            if (compareMarker.EndsWith("GE"))
            {
                return VersionCompareMarker.VG == CompareVersionNumber(RssFeedTool.SystemVersion, versNum) ||
                       VersionCompareMarker.VE == CompareVersionNumber(RssFeedTool.SystemVersion, versNum);
            }

            if (compareMarker.EndsWith("LE"))
            {
                return VersionCompareMarker.VL == CompareVersionNumber(RssFeedTool.SystemVersion, versNum) ||
                       VersionCompareMarker.VE == CompareVersionNumber(RssFeedTool.SystemVersion, versNum);
            }

            if (compareMarker.EndsWith("E"))
            {
                return VersionCompareMarker.VE == CompareVersionNumber(RssFeedTool.SystemVersion, versNum);
            }
            
            // A marker that ends in none of these letters imposes no constraint.
            return true;
        }

        /// <summary>
        /// Translate categories 
        /// </summary>
        private static void ParseOldCategory(string strCategory, List<string> categoryList)
        {
            // Each comma-separated code goes through GetCategoryCode; for example, "C2,$3" yields
            // two numbers, each turned back into an enum name and looked up. An empty strCategory
            // gives one empty piece, which stays -1 without parsing.
            string[] arrCategories = strCategory.Split(',');

            foreach (string str in arrCategories)
            {
                CategoryCode category = GetCategoryCode(str);
                if (CategoryCode.Invalid != category)
                {
                    // Uses the lazy property, so this works whether or not Initialize ran; a value
                    // with no named member formats as digits under ToString and finds no key.
                    if (CategoryCodeMap.ContainsKey(category.ToString()))
                    {
                        string strCtg = CategoryCodeMap[category.ToString()];
                        AppendCategory(strCtg, categoryList);
                    }
                }
            }
        }

        /// <summary>
        /// Add to list
        /// </summary>
        private static void AppendCategory(string strCategory, List<string> categoryList)
        {
            // Empty text is skipped and duplicates are kept out, using the case-sensitive ordinal
            // equality of string.
            if ("" != strCategory && !categoryList.Contains(strCategory))
            {
                categoryList.Add(strCategory);
            }
        }

        #endregion
    }
}
