/*
 * Answers which source and target IDs a repository connection may use, and whether an exchange
 * between two plugins is supported, by delegating to the exchange configuration. Each public
 * method reads the configuration through the private Configuration property, so there is no cached
 * state and no required call order. When a connection or its repository identifier is missing, the
 * ID lookups fall back to the full plugin registry lists instead of narrowing by plugin.
 */
using System;
using Bentley.ECExchange;
using Bentley.ECExchange.Configuration;
using System.Collections.Generic;

namespace Bentley.ECExchangeApplication.Controls
    {
    internal class ConfigurationManager
        {
        /// <summary>
        /// Fetches the configuration again on every access; any failure is rethrown as
        /// ConfigurationNotAvailableException.
        /// </summary>
        private static ExchangeConfiguration Configuration
            {
            get
                {
                try
                    {
                    return ExchangeConfiguration.GetConfiguration ();
                    }
                catch (Exception e)
                    {
                    // Only the message is carried over, so the inner exception's type and stack
                    // trace are lost to callers.
                    throw new ConfigurationNotAvailableException (e.Message);
                    }
                }
            } // Configuration

        public static List<String> GetAllowedSourceIDs (RepositoryConnectionInfo repositoryConnectionInfo)
            {
            // A null connection or identifier means no plugin is known yet, so every registered
            // source ID is offered.
            if (null == repositoryConnectionInfo ||
                null == repositoryConnectionInfo.RepositoryIdentifier)
                {
                return Configuration.ECPluginRegistry.SourceIDs;
                }
            else
                {
                // With a known repository, the list narrows to the sources the configuration
                // allows for that plugin ID.
                return Configuration.GetPossibleSourceIDs (repositoryConnectionInfo.RepositoryIdentifier.ECPluginID);
                }
            } // GetAllowedSourceIDs

        public static List<String> GetAllowedTargetIDs (RepositoryConnectionInfo repositoryConnectionInfo)
            {
            // Mirrors GetAllowedSourceIDs, using the registry's target list as the fallback.
            if (null == repositoryConnectionInfo ||
                null == repositoryConnectionInfo.RepositoryIdentifier)
                {
                return Configuration.ECPluginRegistry.TargetIDs;
                }
            else
                {
                return Configuration.GetPossibleTargetIDs (repositoryConnectionInfo.RepositoryIdentifier.ECPluginID);
                }
            } // GetAllowedTargetIDs

        public static bool IsExchangeSupported (Definition definition)
            {
            // Any missing link from the definition down to either plugin ID yields false instead
            // of an exception; Target is read through a cast to RepositoryConnectionInfo, while
            // Source is used directly.
            if (null == definition                                  ||
                null == definition.Source                           ||
                null == definition.Target                           ||
                null == definition.Source.RepositoryIdentifier       ||
                null == ((RepositoryConnectionInfo)definition.Target).RepositoryIdentifier       ||
                null == definition.Source.RepositoryIdentifier.ECPluginID ||
                null == ((RepositoryConnectionInfo)definition.Target).RepositoryIdentifier.ECPluginID)
                {
                return false;
                }

            return Configuration.IsExchangeSupported (definition.Source.RepositoryIdentifier.ECPluginID,
                                                      ((RepositoryConnectionInfo)definition.Target).RepositoryIdentifier.ECPluginID);
            } // IsExchangeSupported


        public static bool IsExchangeSupported (String sourceId, String targetId)
            {
            // Unlike the Definition overload, the IDs are passed on without null checks.
            return Configuration.IsExchangeSupported (sourceId, targetId);
            } // IsExchangeSupported
        } // ConfigurationManager
    }
