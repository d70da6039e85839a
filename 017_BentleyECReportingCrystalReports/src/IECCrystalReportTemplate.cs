using System;
using Bentley.EC.ReportingServices;
using Bentley.ECObjects.Instance;

namespace Bentley.EC.Reporting.CrystalReports
    {
    /// <summary>
    /// Represents a EC object that serves as a template for formatting reports.
    /// An instance of this object serves to format data within the schema.
    /// </summary>
    public interface IECCrystalReportTemplate : IECReportTemplate, ICloneable
    {
        /// <summary>
        /// This is read-only through the interface. The dialog edits the location through the
        /// TEMPLATE_LOCATION property of the template's instance.
        /// </summary>
        string TemplateLocation { get; }
    }
}
