/*
 * Converts a semicolon-separated list of wildcard patterns into one regular expression. Spaces
 * around separators and at both ends are stripped. Each non-empty pattern has * and ? replaced by
 * classes of letters, digits and underscore and is anchored with ^ and $. The anchored patterns
 * are then joined as parenthesized alternatives.
 */
using System;
using System.Text.RegularExpressions;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    class WildCardsUtility
    {
        #region Private Constants
        private static string regexpAllowedSymbols = "[0-9A-Za-z_]";
        private static string regexpEntityNameChar = "([0-9A-Za-z_])";
        private static string regexpEntityNameCharsOrNothing = "([0-9A-Za-z_]*)";
        private static string ListSeparator = ";";
        #endregion

        #region Implementation
        public static string GetRegExpForWildCardList(string wildCardList)
        {
            // Example: " a*; b? " trims to "a*;b?" and returns
            // "(^a([0-9A-Za-z_]*)$)|(^b([0-9A-Za-z_])$)"; an empty list returns an empty string,
            // and empty entries such as the one in "a;;b" are skipped.
            if (wildCardList.Length <= 0)
                return "";
            // Do the beginning and the end of the string
            wildCardList = TrimRegionString(wildCardList);

            string allRegExps;
            bool first = true;

            allRegExps = "";
            foreach (string currWildCard in wildCardList.Split(ListSeparator.ToCharArray()))
            {
                if (string.IsNullOrEmpty(currWildCard))
                    continue;

                if (first)
                    allRegExps += "(" + EncloseRegExp(GetRegExpForWildCard(currWildCard)) + ")";
                else
                    allRegExps += "|(" + EncloseRegExp(GetRegExpForWildCard(currWildCard)) + ")";
                first = false;
            }
            return allRegExps;
        }

        private static string TrimRegionString(string RegionString)
        {
            string result;
            Regex r = new Regex(@"(\ *;\ *)");
            result = r.Replace(RegionString, ListSeparator);
            r = new Regex(@"((^\ *)|(\ *$))");
            result = r.Replace(result, "");
            return result;
        }

        private static string EncloseRegExp(string regexp)
        {
            // A pattern that already starts with ^ and ends with $ is kept as it is, so it is not
            // anchored twice.
            if (regexp.StartsWith("^", StringComparison.Ordinal) && regexp.EndsWith("$", StringComparison.Ordinal))
                return regexp; // it's already enclosed

            return "^"+regexp+"$";
        }

        private static string GetRegExpForWildCard(string wildCard)
        {
            // * becomes zero or more name characters and ? exactly one; * is replaced first, and
            // its replacement contains no ?, so the second step leaves it untouched.
            wildCard = wildCard.Replace("*", regexpEntityNameCharsOrNothing);
            wildCard = wildCard.Replace("?", regexpEntityNameChar);
            return wildCard;            
        }
        #endregion
    }
}
