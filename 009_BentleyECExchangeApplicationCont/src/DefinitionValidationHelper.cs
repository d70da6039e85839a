using System.Globalization;
using Bentley.ECExchange;
using Bentley.ECExchange.Configuration;
using Bentley.ECSystem.Repository;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// Provides helper methods for validating definition.
    /// </summary>
    public abstract class DefinitionValidationHelper
        {
        /// <summary>
        /// Validates <see cref="Definition"/> using source and target connections.
        /// </summary>
        /// <param name="sourceConnection">Source connection</param>
        /// <param name="targetConnection">Target connection</param>
        /// <param name="definition">Definition to be validated</param>
        /// <param name="showMessages">Flag to show messages in case there is validation exception</param>
        /// <returns></returns>
        public static bool Validate (RepositoryConnection sourceConnection, RepositoryConnection targetConnection, Definition definition, bool showMessages)
            {
            // having source or target ECPlugin(s) missed will cause an exception in definition validation
            if (!CheckExchangePossibility (definition, showMessages))
                return false;

            try
                {
                // Only the validation exception type is caught here; any other exception
                // propagates to the caller.
                definition.Validate (sourceConnection, targetConnection);
                }
            catch (ECExchangeDefinitionValidationException e)
                {
                if (showMessages)
                    UIHelper.ShowError (e.DetailedMessage);

                return false;
                }

            try
                {
                // Query checks are skipped without a source connection, so the connectionless
                // overload validates only the definition itself.
                if (sourceConnection != null)
                    definition.Queries.ValidateAgainstConnections (sourceConnection, targetConnection);
                }
            catch (ECExchangeDefinitionQueriesValidationException e)
                {
                if (showMessages)
                    UIHelper.ShowError (e.DetailedMessage);

                return false;
                }

            return true;
            }

        /// <summary>
        /// Validates <see cref="Definition"/> without source and target connections
        /// </summary>
        /// <param name="definition">Definition to be validate</param>
        /// <param name="showMessages">Flag to show messages in case there is validation exception</param>
        /// <returns></returns>
        public static bool Validate (Definition definition, bool showMessages)
            {
            // Validates with null connections, so query validation against connections is skipped.
            return Validate (null, null, definition, showMessages);
            }

        /// <summary>
        /// Checks the possibility of exchange for given <see cref="Definition"/>
        /// </summary>
        /// <param name="definiton">Definition</param>
        /// <param name="showMessages">Flag to show messages</param>
        /// <returns></returns>
        public static bool CheckExchangePossibility (Definition definiton, bool showMessages)
            {
            // GetECPluginInfo returns null when connection info or its identifier is missing, in
            // which case the check passes and later validation reports the problem.
            ECPluginInfo source = Utility.GetECPluginInfo (definiton.Source);
            ECPluginInfo target = Utility.GetECPluginInfo (definiton.Target);

            if (source != null && target != null)
                {
                string error = null;
                // Checks are ordered so that only the first failure is reported: unsupported
                // pairing, then source availability, then target availability.
                if (!ConfigurationManager.IsExchangeSupported (source.ID, target.ID))
                    error = string.Format (CultureInfo.InvariantCulture, LocalizedStrings.ExchangeFrom0To1IsNotSupported, source.Label, target.Label);
                else if (!source.IsAvailable)
                    error = string.Format (CultureInfo.InvariantCulture, LocalizedStrings.SourceRepository0IsNotAvailable, source.ID);
                else if (!target.IsAvailable)
                    error = string.Format (CultureInfo.InvariantCulture, LocalizedStrings.TargetRepository0IsNotAvailable, target.ID);

                if (error != null)
                    {
                    if (showMessages)
                        UIHelper.ShowError (error);
                    return false;
                    }
                }
            return true;
            }
        }
    }
