using System;
using System.Collections.Generic;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.EC.Presentation.View;
using Bentley.EC.Presentation.Navigation;
using Bentley.Collections;
using Bentley.Asserts;
using Bentley.EC.Presentation;
using Bentley.EC.Plugin;
using Bentley.Exceptions;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// View provider, specific to the Report Server plugin.
    /// </summary>
    class ECReportViewProvider : ViewProvider
    {
        /// <summary>
        /// Retrieves the <see cref="ECView"/> for the given <see cref="RepositoryConnection"/> and the given <see cref="NavNode"/>.
        /// </summary>
        /// <param name="connection">The RepositoryConnection that is being used to retrieve this node.</param>
        /// <param name="ecView">The ECView that is being returned.
        ///     It is expected that ecView.View parameter will be null on input and will be set on output.
        ///     Also ecView.ContentGroups parameter must not be null an should contain at least one
        ///     content group: the one that will be displayed.
        ///     If it contains more than one content group, all but the first will be ignored.</param>
        /// <param name="navNode">The NavNode for which this ECView is to be retrieved.</param>
        /// <param name="requiredFields">The fields the calling component needs to add columns to it's view which relate to the linked record.</param>
        /// <param name="extendedParameters">
        ///     Extended argument for future enhancements. Currently not used.
        ///     This argument can be left null by the caller.
        ///	    Providers may make their own extensions for user specific arguments e.g. MergeResults
        /// </param>
        public override void GetView(RepositoryConnection connection, ECView ecView, NavNode navNode, string[] requiredFields, IExtendedParameters extendedParameters)
        {
            if (connection == null)
            {
                // A null connection or view is rejected before the connection type is checked.
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            }

            if (ecView == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("ecView"));
            }

            ECReportConnectionProvider connectionProvider = new ECReportConnectionProvider();
            // Connections of other plugins are ignored, and ecView is left untouched.
            if (!ECReportConnectionProvider.SupportsConnection(connection))
            {
                return;
            }

            // If the connection is closed, there is no way to return a view.
            if (ConnectionState.Open != connectionProvider.GetState(connection, null))
            {
                throw ThrowingPolicy.Apply(new ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier));
            }

            // create a content group list that will contain a single content group shown by the report instance editor
            ecView.ContentGroups = new List<ContentGroup>();
            // The content groups of ecView were replaced just above, so any group the caller
            // passed in is dropped. The result always holds exactly this one group.
            ContentGroup group = new ContentGroup();
            // This display type string names the editor that shows the group.
            group.DisplayType = "ReportingServices.ECReportInstanceEditor";
            ecView.ContentGroups.Add(group);
        }

        /// <summary>
        /// Gets the ECPluginIdentifier for the ECReport.
        /// </summary>
        /// <param name="session">The current session.</param>
        /// <returns>The ECPluginIdentifier for the ECReport.</returns>
        public override ECPluginIdentifier GetECPluginIdentifier(Bentley.ECSystem.Session.ECSession session)
        {
            // Culture is set before PluginDisplayName is read. The ID string matches the one from
            // ECReportPersistenceProvider.
            if (null == session)
            {
                LocalizedStrings.Culture = System.Globalization.CultureInfo.CurrentUICulture;
            }
            else
            {
                LocalizedStrings.Culture = session.UICulture;
            }
            return new ECPluginIdentifier("Bentley.EC.ReportingServices", LocalizedStrings.PluginDisplayName);
        }
    }
}
