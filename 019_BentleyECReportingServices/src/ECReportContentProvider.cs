using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Collections;
using Bentley.EC.AbstractUI;
using Bentley.EC.Plugin;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.EC.ReportingServices.UI;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Query;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.XML;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.Exceptions;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// Supplies the selected report or category instance as the content for a nav node.
    /// </summary>
    class ECReportContentProvider : ContentProvider
    {
        #region ContentProvider Implementation
        /// <summary>
        /// Gets the contents.
        /// </summary>
        /// <param name="connection">See base class</param>
        /// <param name="contentProviderPageableContainers">See base class</param>
        /// <param name="contentGroup">See base class</param>
        /// <param name="navNode">See base class</param>
        /// <param name="pageSize">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        /// <returns>See base class</returns>
        public override int GetContents(RepositoryConnection connection,
            IList<ContentProviderPageableContainer> contentProviderPageableContainers,
            ContentGroup contentGroup,
            NavNode navNode,
            int pageSize,
            IExtendedParameters extendedParameters)
        {
            if (connection == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            }
            if (contentGroup == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("contentGroup"));
            }

            // Instance needed only for GetState; the state lives in the session, so a fresh
            // provider sees it.
            ECReportConnectionProvider reportRespPlugin = new ECReportConnectionProvider();
            if (!ECReportConnectionProvider.SupportsConnection(connection))
            {
                // Connections of other plug-ins contribute no content rather than failing.
                return 0;
            }
            
            // ensure the connection is open
            if (reportRespPlugin.GetState(connection, null) != ConnectionState.Open)
            {
                // Content is only served for files opened through ECReportConnectionProvider.Open
                // in the same session.
                throw ThrowingPolicy.Apply(new ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier));
            }
            
            // Stays empty for nodes that are neither report nor category, giving a zero-count
            // container.
            ECInstanceList ecinstanceList = new ECInstanceList();
            //Check to see if it is a report node selected and add instance to ec instance list for results..
            if (((ECKey)navNode.Key).ClassName == ECReportSchemaFileLocater.EC_REPORT_CLASSNAME)
            {
                //Check to see if report node was selected...if so we only want to return the report's data and not folder...(Only a report can be in ECInstance node selected..
                IECReport report = ((IReadAndRemoveNamedValues<object>)navNode.ExtendedData)["ECInstanceObject"] as IECReport;
                // Assumes the node carries an IECReport under "ECInstanceObject"; any other object
                // makes the cast null and this throws.
                ecinstanceList.Add(report.Instance);
      
            }
            // Check if category node was selected and add its instance if so...
            else if (((ECKey)navNode.Key).ClassName == "REPORT_CATEGORY")
            {
                IECReportCategory reportcategory = ((IReadAndRemoveNamedValues<object>)navNode.ExtendedData)["ECInstanceObject"] as IECReportCategory;
                // Same assumption for categories with IECReportCategory.
                ecinstanceList.Add(reportcategory.Instance);

            }
            
            //Update the extended data setting for the extended menu provider.... to enable and disable the ce menu items such as add/edit report..copy report etc/
            if (ECReportsContextMenuProvider.Instance != null)
            {
                // Refreshes context menu enablement for the selected node before content is
                // returned.
                ECReportsContextMenuProvider.Instance.UpdateAUICommandItems(navNode);
            }
            
            
            // Count is taken from the list up front; the forward cursor then yields the same
            // instances lazily.
            ContentProviderPageableContainer resultsContainer = new ContentProviderPageableContainer(contentGroup, connection, ecinstanceList.Count, pageSize, new ForwardCursorDataSupplier<object>(ConvertToContentServiceElements(ecinstanceList)));
            contentProviderPageableContainers.Add(resultsContainer);

            return resultsContainer.Count;
        }

        private static IEnumerable<object> ConvertToContentServiceElements(ECInstanceList qresults)
        {
            foreach (IECInstance resultInstance in qresults)
            {
              yield return resultInstance;
            }
        }
        /// <summary>
        /// Returns connection plug-in identifier
        /// </summary>
        /// <param name="session">See base class</param>
        /// <returns>See base class</returns>
        public override ECPluginIdentifier GetECPluginIdentifier(ECSession session)
        {
            if (session == null)
            {
                LocalizedStrings.Culture = System.Threading.Thread.CurrentThread.CurrentUICulture;
            }
            else
            {
                LocalizedStrings.Culture = session.UICulture;
            }
            // Must match ECREPORT_PLUGINID in the connection provider.
            return new ECPluginIdentifier("Bentley.EC.ReportingServices", LocalizedStrings.PluginDisplayName);

        }
        #endregion
    }
}
