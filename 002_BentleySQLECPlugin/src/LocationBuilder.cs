/*
 * Turns one or more connection strings into a lowercase location string that CheckLocation
 * searches for inside a requested location. For each string, the values of recognised keys are
 * taken in a fixed order and joined with ':'. Results for separate strings are joined with '#'.
 * Example: "Server=DB1;Database=Sales;User Id=sa" gives "db1:sales:sa". The single-string overload
 * returns empty for null or empty input.
 */
using System;
using System.Data.Common;
using System.Globalization;

namespace Bentley.SQLECPlugin
    {
    /// <summary>
    /// Extracts location from connection string
    /// </summary>
    public static class LocationBuilder
        {
        public static string BuildLocation (string[] connectionStrings)
            {
            string location = string.Empty;

            if (connectionStrings == null)
                {
                return location;
                }

            foreach (string connectionString in connectionStrings)
                {
                var builder = new DbConnectionStringBuilder();
                // The builder matches keys case-insensitively, so "User Id" and "USER ID" both
                // match "user id". A malformed string throws when it is assigned here.
                builder.ConnectionString = connectionString;

                if (builder.ContainsKey ("Dsn"))
                    {
                    location += builder["Dsn"] + ":";
                    }

                if (builder.ContainsKey ("Server"))
                    {
                    location += builder["Server"] + ":";
                    }

                if (builder.ContainsKey ("Dbq"))
                    {
                    location += builder["Dbq"] + ":";
                    }

                if (builder.ContainsKey ("HostName"))
                    {
                    location += builder["HostName"] + ":";
                    }

                if (builder.ContainsKey ("data source"))
                    {
                    location += builder["data source"] + ":";
                    }

                if (builder.ContainsKey ("initial catalog"))
                    {
                    location += builder["initial catalog"] + ":";
                    }

                if (builder.ContainsKey ("Database"))
                    {
                    location += builder["Database"] + ":";
                    }

                if (builder.ContainsKey ("user id"))
                    {
                    location += builder["user id"] + ":";
                    }

                if (builder.ContainsKey ("Uid"))
                    {
                    location += builder["Uid"] + ":";
                    }

                // Drops the trailing ':' left by the last appended value, then '#' marks the end
                // of this string's part.
                if (location.Length > 0)
                    {
                    location = location.Remove (location.Length - 1);
                    }

                location += '#';
                }

            // Removes the final '#'. Example with "Server=A" and "Server=B": "a:" becomes "a",
            // then "a#", then "a#b", then "a#b#", and finally "a#b".
            if (location.Length > 0)
                {
                location = location.Remove (location.Length - 1);
                }

            // Invariant lowercasing matches the lowercasing CheckLocation applies to the requested
            // location.
            return location.ToLower (CultureInfo.InvariantCulture);
            }

        /// <summary>
        /// Creates a location string based on connection string
        /// </summary>
        /// <param name="connectionString">location source string</param>
        /// <returns>location string or an empty string if the connection string is null or empty</returns>
        public static string BuildLocation (string connectionString)
            {
            if (string.IsNullOrEmpty (connectionString))
                {
                return string.Empty;
                }

            return BuildLocation (new[] { connectionString });
            }
        }
    }
