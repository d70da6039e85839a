using System;
using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

using Bentley.EC.Persistence;
using Bentley.ECSystem;

using Bentley.EC.Persistence.Query;
using Bentley.Exceptions;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// Data supplier for Report Server
    /// </summary>
    public class ECReportDataSupplier : IPageableContainerDataSupplier<IECInstance>, IDisposable
    {
        /// <summary>
        /// List of instances
        /// </summary>
        private IList<IECInstance> m_ecInstanceList;

       /// <summary>
        /// Constructor for ECReportDataSupplier.
        /// </summary>
        /// <param name="instances">ECInstances</param>
        /// <param name="query">query against which instances needs to be evaluated.</param>
        public ECReportDataSupplier(IList<IECInstance> instances, ECQuery query)
        {
            // Only instances that pass the query's where clause are kept, so this list can be
            // shorter than the one passed in.
            m_ecInstanceList = new List<IECInstance>();
            foreach (IECInstance instance in instances)
            {
                if (EvaluationHelper.IsMatch(null, instance, query.WhereClause))
                {
                    m_ecInstanceList.Add(instance);
                }
            }
        }
        #region IPageableContainerDataSupplier<ECInstance> Members

        /// <summary>
        /// Gets the list of all retrieved instances.
        /// </summary>
        public IEnumerable<IECInstance> Items
        {
            // Returns the internal list itself.
            get { return m_ecInstanceList; }
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Disposes the object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the object.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // After disposal Items returns null and Count throws NullReferenceException, so
                // neither may be used then.
                m_ecInstanceList = null;
            }
        }

        #endregion

        /// <summary>
        /// Gets the count of instances.
        /// </summary>
        public int Count
        {
            get { return m_ecInstanceList.Count; }
        }
    }
}
