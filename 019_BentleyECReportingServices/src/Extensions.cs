/*
 * Declares the contracts of the reporting model, with no behavior of its own. A report wraps an EC
 * instance and carries a query, a category, its supported templates and a default template.
 * Categories link to a base category and hold reports and subcategories, with name lookups over
 * them. Templates are cloneable and name the factory that owns them. A template factory builds
 * templates from instances, checks whether a report fits a template, and generates output from a
 * data connection and a reports connection. IReportDefinition is a settable name, assembly path
 * and factory class triple.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Formatter;
using Bentley.EC.Persistence.Operators;
using Bentley.ECSystem.Repository;
using Bentley.EC.Presentation.Window;

namespace Bentley.EC.ReportingServices
    {
    // IECReport Interface

    public interface IECReport
        {
        IECInstance Instance { get; }
        string Name { get; }
        string DisplayLabel { get; }
        string Description { get; }
        ECQuery Query { get; }
        IList<IECReportTemplate> SupportedTemplates { get; }
        /// <summary>
        /// Settable, unlike the supported list, which changes only through SetSupportedTemplates.
        /// </summary>
        IECReportTemplate DefaultTemplate { get; set; }
        IECReportCategory Category { get; set;}

        /// <summary>
        /// Hands back two results through out parameters, a relationship collection and a list of
        /// related instances, for the given instance.
        /// </summary>
        void GetRelatedInstances ( IECInstance inst, bool getAllRelatedInstances, out IECRelationshipInstanceCollection relationInstCol, out IList<IECInstance> relatedInstances );
        void SetSupportedTemplates ( IList<IECReportTemplate> supportedTemplates );
        }

    public interface IECReportCategory
        {
        IECInstance Instance { get; }
        string Name { get; }
        string DisplayLabel { get; }
        /// <summary>
        /// Settable so a category can be attached under another one after it is built.
        /// </summary>
        IECReportCategory BaseCategory { get; set;}
        IList<IECReport> Reports { get; }
        IList<IECReportCategory> Subcategories { get; }

        /// <summary>
        /// The boolean selects whether the lookup also covers subcategories or only this category's
        /// own list.
        /// </summary>
        IECReport FindReportByName (string reportName, bool findInSubcategory);
        IECReportCategory FindSubcategoryByName (string categoryName, bool findInSubcategory);
        }

    // IECReportTemplate Interface

    public interface IECReportTemplate : ICloneable
        {
        IECInstance Instance { get; }
        string Name { get; }
        string ReportTemplateFactoryName { get; }
        }

    public interface IECReportMultiTemplateSupport
        {
        /// <summary>
        /// Takes a template and returns a template, so callers must use the returned object rather
        /// than assume the argument was changed in place.
        /// </summary>
        IECReportTemplate EditTemplate (IECReportTemplate reportTemplate);
        }

    public interface IECReportTemplateFactory
        {
        IECClass ReportTemplateClass { get; }
        IECReportTemplate GetReportTemplateFromInstance (IECInstance ecInstance);
        IECReportTemplate DefaultTemplate { get; }

        /// <summary>
        /// Takes two connections, one for the data being reported on and one for the store holding
        /// the report definitions.
        /// </summary>
        void GenerateReport (RepositoryConnection dataConnection, RepositoryConnection reportsConnection, IECReport report, IECReportTemplate reportTemplate, IExtendedParameters extendedParameters);
        bool IsReportValidForTemplate ( IECReport report, IECReportTemplate reportTemplate );
        }

    #region Report Definition interface
    public interface IReportDefinition
        {
        string Name
            {
            get;
            set;
            }
        string AssemblyPath
            {
            get;
            set;
            }
        string TemplateFactoryClass
            {
            get;
            set;
            }
        }
    #endregion Report Definition interface
    }
