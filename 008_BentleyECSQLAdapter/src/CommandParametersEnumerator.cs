using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace Bentley.EC.SQLAdapter
{
    [System.CLSCompliant(false)]
    public class CommandParametersEnumerator : IEnumerable
    {
        private readonly List<string> _parNames = new List<string>();
        /// <summary>
        /// Initializes a new instance of the <see cref="CommandParametersEnumerator"/> class.
        /// </summary>
        /// <param name="sqlCommand">The SQL command.</param>
        public CommandParametersEnumerator(string sqlCommand)
        {
            // The result of Replace is discarded; this overload only collects parameter names,
            // leaving the command text unchanged.
            Regex.Replace(sqlCommand, @"@(?<name>\w[\.\w]*)", new MatchEvaluator(ParamMatched));
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="CommandParametersEnumerator"/> class.
        /// </summary>
        /// <param name="sqlCommand">The SQL command.</param>
        public CommandParametersEnumerator(ref string sqlCommand)
        {
            // Each named parameter is replaced by a positional "?", so "a=@x and b=@y.z" becomes
            // "a=? and b=?" with names x and y.z in that order.
            sqlCommand = Regex.Replace(sqlCommand, @"@(?<name>\w[\.\w]*)", new MatchEvaluator(ParamMatched));
        }
        private string ParamMatched(Match m)
        {         
            // Names are recorded in match order, which is the order of the positional markers; a
            // repeated name is listed once per use.
            _parNames.Add(m.Groups["name"].Value);

            return "?";
        }

        #region IEnumerable Members

        /// <summary>
        /// Gets the enumerator.
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return _parNames.GetEnumerator();
        }

        #endregion
    }
}
