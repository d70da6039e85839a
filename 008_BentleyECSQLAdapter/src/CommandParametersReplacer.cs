/*
 * Rewrites every "?" in an SQL string as the prefix plus a counter starting at 1, so "a=? and b=?"
 * with prefix "@p" becomes "a=@p1 and b=@p2".
 */
using System.Text.RegularExpressions;

namespace Bentley.EC.SQLAdapter
{
    internal class CommandParametersReplacer
    {
        private readonly Regex _parEx = new Regex(@"\?");
        private int _parNo;
        private string _parPrefix;
        public string ReplaceParameters(string sql, string parNamePrefix)
        {
            // The reset lets each call number its placeholders from 1 again.
            _parNo = 0;
            _parPrefix = parNamePrefix;
            return _parEx.Replace(sql, new MatchEvaluator(ParamMatched));
        }

        private string ParamMatched(Match m)
        {
            _parNo++;
            return _parPrefix + _parNo;
        }

    }
}
