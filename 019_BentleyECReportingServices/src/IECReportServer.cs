/*
 * Declares the report server contract, the single point through which reports, categories and
 * templates are listed, created, updated and deleted. It also exposes the report schema and the
 * registered template factories. It resolves which factory owns a given template, generates a
 * report with a chosen template, and runs a report's query to return raw results. Extended
 * parameters are passed through unchanged to generation and querying.
 */
using System.Collections.Generic;

using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Instance.Transaction;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Schema.ObjectSupport;
using Bentley.ECObjects.Schema.Persistence;
using Bentley.ECObjects.Schema.Query;
using Bentley.ECObjects.Schema.RecognizedClasses;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;

using Bentley.EC.ReportingServices.UI;

namespace Bentley.EC.ReportingServices
    {
    // IECReportServer interface

    public interface IECReportServer
        {
        IList<IECReport> Reports { get; }
        IECSchema ReportSchema { get; }
        IList<IECReportTemplate> Templates { get; }
        IList<IECReportCategory> Categories { get; }
        IList<IECReportTemplateFactory> TemplateFactories { get; }

        /// <summary>
        /// Maps a template back to the factory able to render it, so GenerateReport can dispatch to
        /// that factory.
        /// </summary>
        IECReportTemplateFactory GetTemplateFactoryForTemplate (IECReportTemplate reportTemplate);
        void GenerateReport (IECReport report, IECReportTemplate reportTemplate, IExtendedParameters extendedParameters);
        /// <summary>
        /// Returns query results without rendering any template.
        /// </summary>
        QueryResults GetQueryResults (IECReport report, IExtendedParameters extendedParameters);

        void AddReport (IECReport report);
        void UpdateReport (IECReport report);
        void DeleteReport (IECReport report);

        void AddCategory (IECReportCategory category);
        void UpdateCategory (IECReportCategory category);
        void DeleteCategory (IECReportCategory category);

        void AddTemplate (IECReportTemplate reportTemplate);
        void UpdateTemplate (IECReportTemplate reportTemplate);
        void DeleteTemplate (IECReportTemplate reportTemplate);
        }
    }
