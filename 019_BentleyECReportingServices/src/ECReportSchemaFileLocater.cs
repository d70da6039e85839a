/*
 * Builds the ECREPORT schema in memory and hands it out through the schema locater interface. The
 * constructor only stores the template factory list. LocateSchema matches the requested name and
 * calls GetECReportSchema. On its first call that method builds the report, template and category
 * classes and three relationship classes, then attaches each factory's class under the generic
 * template class. It caches the result in m_ecReportSchemma, so later calls return the same object
 * and never see factories added to the list afterwards.
 */
using System.Collections.Generic;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.UI;
using Bentley.ECObjects;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// Provides ECReportSchema construction for ECReport ECSchemaLocator.
    /// </summary>
    public class ECReportSchemaFileLocater : IECSchemaLocater
    {
        #region members
        /// <summary>
        /// Matched in LocateSchema with ordinal, case-sensitive string equality, so a request for
        /// "ecreport" gets null.
        /// </summary>
        internal const string EC_REPORT_SCHEMA_NAME = "ECREPORT";
        /// <summary>
        /// The content and image providers compare navigation keys and class names against REPORT
        /// and REPORT_CATEGORY, so changing either value changes which nodes get report content and
        /// which icons are chosen.
        /// </summary>
        internal const string EC_REPORT_CLASSNAME = "REPORT";
        internal const string EC_REPORT_CLASSNAME_DL = "Report";
        internal const string EC_REPORT_CATEGORY_CLASSNAME = "REPORT_CATEGORY";
        internal const string EC_REPORT_CATEGORY_CLASSNAME_DL = "Report Category";
        internal const string EC_REPORT_TEMPLATE_CLASSNAME = "REPORT_TEMPATE";
        internal const string EC_REPORT_TEMPLATE_CLASSNAME_DL = "Report Template";
        internal const string EC_REPORT_HAS_TEMPLATE_CLASSNAME ="REPORT_HAS_TEMPLATE";
        internal const string EC_REPORT_HAS_DEFAULT_TEMPLATE_CLASSNAME = "REPORT_HAS_DEFAULT_TEMPLATE";        
        internal const string CATEGORY_HAS_EC_REPORT_CLASSNAME = "CATEGORY_HAS_REPORT";
        internal const string EC_REPORT_NAME_PROPERTY = "NAME";
        /// <summary>
        /// Both the report and the category class carry a property named DISPLAY_LABEL; each name
        /// only has to be unique within its own class.
        /// </summary>
        internal const string EC_REPORT_DISPLAYLABEL_PROPERTY = "DISPLAY_LABEL";
        internal const string EC_REPORT_DESC_PROPERTY = "DESCRIPTION";
        internal const string EC_REPORT_QUERY_PROPERTY = "ECQUERY_DEFINITION";
        /// <summary>
        /// The only public name constant here; the rest are internal to this assembly.
        /// </summary>
        public const string ECTemplateNameProperty = "TEMPLATE_NAME";
        internal const string EC_CATEGORY_NAME_PROPERTY = "CATEGORY_NAME";
        internal const string EC_CATEGORY_BASE_CATEGORY_PROPERTY = "BASE_CATEGORY_ID";
        internal const string EC_CATEGORY_DISPLAYLABEL_PROPERTY = "DISPLAY_LABEL";

        /// <summary>
        /// Null until GetECReportSchema first runs; after that it holds the finished schema for the
        /// lifetime of this locater.
        /// </summary>
        private ECSchema m_ecReportSchemma;
        /// <summary>
        /// May be null; GetECReportSchema checks for that before adding factory classes.
        /// </summary>
        private IList<IECReportTemplateFactory> m_reportTemplateFactories;
        #endregion

        #region construction
        /// <summary>
        /// Initializes a new instance of the <see cref="ECReportSchemaFileLocater"/> class.
        /// </summary>
        public ECReportSchemaFileLocater(IList<IECReportTemplateFactory> templateFactories)
        {
            // Keeps the caller's list reference as given; it is read only once, when the schema is
            // first built.
            m_reportTemplateFactories = templateFactories;
        }
        #endregion

        #region IECSchemaLocater members
        /// <summary>
        /// Returns 1 for every context; the argument is not examined.
        /// </summary>
        public int GetPriority(object context)
        {
            return 1;
        }

        /// <summary>
        /// Only schemaName is used. The version numbers, match type, parent schema and context are
        /// ignored, so a request for any version of ECREPORT gets the 1.0 schema, and any other
        /// name gets null.
        /// </summary>
        public IECSchema LocateSchema(string schemaName, int versionMajor, int versionMinor, SchemaMatchType matchType, IECSchema parentSchema, object context)
        {

            if (schemaName == EC_REPORT_SCHEMA_NAME)//"ECREPORT")
            {
                return GetECReportSchema();

            }

            return null;
        }
        #endregion

        #region private function to build the report schema
        /// <summary>
        /// Builds the schema only while the cache field is null, so each step below runs at most
        /// once per locater instance.
        /// </summary>
        private ECSchema GetECReportSchema()
        {
            if (m_ecReportSchemma == null)
            {
                m_ecReportSchemma = new ECSchema("ECREPORT", 1, 0, EC_REPORT_SCHEMA_NAME); //"ECREPORT"

                // Create report class
                IECClass reportClass = new ECClass(EC_REPORT_CLASSNAME, false);
                reportClass.DisplayLabel = EC_REPORT_CLASSNAME_DL;

                // Create report proprty category
                IECInstance reportPropertyCategoryInstance;
                // All four report properties receive this same category instance as a custom
                // attribute, which places them in one property-pane category.
                reportPropertyCategoryInstance = ECPropertyPane.CreateCategory
                    (EC_REPORT_CLASSNAME_DL, LocalizedStrings.ReportPropertyPane, "", 300000, true);

                // The priorities below drop by one in the order the properties are added: NAME
                // 400000, DISPLAY_LABEL 399999, DESCRIPTION 399998 and ECQUERY_DEFINITION 399997.
                IECProperty nameProperty;
                nameProperty = new ECProperty(EC_REPORT_NAME_PROPERTY, ECObjects.ECObjects.StringType);
                nameProperty.DisplayLabel = LocalizedStrings.ReportName;
                nameProperty.SetCustomAttribute(reportPropertyCategoryInstance);
                ECPropertyPane.SetPriority(nameProperty, 400000);
                reportClass.Add(nameProperty);

                IECProperty displayLabelProperty;
                displayLabelProperty = new ECProperty(EC_REPORT_DISPLAYLABEL_PROPERTY, ECObjects.ECObjects.StringType);
                displayLabelProperty.DisplayLabel = LocalizedStrings.ReportDisplayLabel;
                displayLabelProperty.SetCustomAttribute(reportPropertyCategoryInstance);
                ECPropertyPane.SetPriority(displayLabelProperty, 399999);
                reportClass.Add(displayLabelProperty);

                IECProperty descriptionProperty;
                descriptionProperty = new ECProperty(EC_REPORT_DESC_PROPERTY, ECObjects.ECObjects.StringType);
                descriptionProperty.DisplayLabel = LocalizedStrings.ReportDescription;
                descriptionProperty.SetCustomAttribute(reportPropertyCategoryInstance);
                ECPropertyPane.SetPriority(descriptionProperty, 399998);
                reportClass.Add(descriptionProperty);

                IECProperty queryProperty;
                queryProperty = new ECProperty(EC_REPORT_QUERY_PROPERTY, ECObjects.ECObjects.StringType);
                queryProperty.DisplayLabel = LocalizedStrings.ReportQuery;
                queryProperty.SetCustomAttribute(reportPropertyCategoryInstance);
                // Besides its category, the query property also gets the extended type
                // "EditQuery", which none of the other properties receive.
                queryProperty.SetCustomAttribute(ECPropertyPane.CreateExtendedType("EditQuery"));
                ECPropertyPane.SetPriority(queryProperty, 399997);
                reportClass.Add(queryProperty);
                
                // The report class must be built before the relationship classes below, because
                // they add it as a source and a target.
                m_ecReportSchemma.AddClass(reportClass);

                IECClass reportTemplateClass = new ECClass(EC_REPORT_TEMPLATE_CLASSNAME, false);
                reportTemplateClass.DisplayLabel = EC_REPORT_TEMPLATE_CLASSNAME_DL;

                 // Unlike the report and category properties, TEMPLATE_NAME gets no property-pane
                 // category attribute, and its priority is 40000.
                 IECProperty templateKeyProperty;
                templateKeyProperty = new ECProperty(ECTemplateNameProperty, ECObjects.ECObjects.StringType);
                templateKeyProperty.DisplayLabel = LocalizedStrings.TemplateName;
                ECPropertyPane.SetPriority(templateKeyProperty, 40000);
                reportTemplateClass.Add (templateKeyProperty);
               
               
               
                m_ecReportSchemma.AddClass (reportTemplateClass);
                // Create category
                IECClass reportCategoryClass = new ECClass(EC_REPORT_CATEGORY_CLASSNAME, false);
                reportCategoryClass.DisplayLabel = EC_REPORT_CATEGORY_CLASSNAME_DL;

                // Create report proprty category
                IECInstance reportCategoryPropertyCategoryInstance;
                // This category is named with the literal "ReportCategory" rather than the Report
                // Category display-label constant.
                reportCategoryPropertyCategoryInstance = ECPropertyPane.CreateCategory
                    ("ReportCategory", LocalizedStrings.CategoryPropertyPane, "", 200000, true);
                
                IECProperty categoryNameProperty;
                categoryNameProperty = new ECProperty(EC_CATEGORY_NAME_PROPERTY, ECObjects.ECObjects.StringType);
                categoryNameProperty.DisplayLabel = LocalizedStrings.CategoryName;
                categoryNameProperty.SetCustomAttribute(reportCategoryPropertyCategoryInstance);
                ECPropertyPane.SetPriority(categoryNameProperty, 400000);
                reportCategoryClass.Add(categoryNameProperty);

                IECProperty categoryDisplayLabelProperty;
                categoryDisplayLabelProperty = new ECProperty(EC_CATEGORY_DISPLAYLABEL_PROPERTY, ECObjects.ECObjects.StringType);
                categoryDisplayLabelProperty.DisplayLabel = LocalizedStrings.CategoryDisplayLabel;
                categoryDisplayLabelProperty.SetCustomAttribute(reportCategoryPropertyCategoryInstance);
                ECPropertyPane.SetPriority(categoryDisplayLabelProperty, 399999);
                reportCategoryClass.Add(categoryDisplayLabelProperty);

                IECProperty baseCategoryProperty;
                baseCategoryProperty = new ECProperty(EC_CATEGORY_BASE_CATEGORY_PROPERTY, ECObjects.ECObjects.StringType);
                baseCategoryProperty.DisplayLabel = LocalizedStrings.CategoryBaseCategoryPropertyDisplayLabel;
                baseCategoryProperty.SetCustomAttribute(reportCategoryPropertyCategoryInstance);
                // BASE_CATEGORY_ID carries an extra hide-property attribute on top of its
                // category, unlike the other category properties.
                baseCategoryProperty.SetCustomAttribute(ECPropertyPane.CreateHidePropertyAttribute(true, true));
                ECPropertyPane.SetPriority(baseCategoryProperty, 399998);
                reportCategoryClass.Add(baseCategoryProperty);

                m_ecReportSchemma.AddClass(reportCategoryClass);

                // Create relation class to relate report to template
                IECRelationshipClass reportHasTemplateClass = new ECRelationshipClass(EC_REPORT_HAS_TEMPLATE_CLASSNAME);
                // One report is the source of zero or more templates. Polymorphic targets let
                // classes derived from the template class, such as the factory classes added
                // below, act as targets.
                reportHasTemplateClass.Source.Cardinality = RelationshipCardinality.OneOne;
                reportHasTemplateClass.Source.AddClass(reportClass);
                reportHasTemplateClass.Target.Cardinality = RelationshipCardinality.ZeroMany;
                reportHasTemplateClass.Target.AddClass(reportTemplateClass);
                reportHasTemplateClass.Target.IsPolymorphic = true;
            
                m_ecReportSchemma.AddClass (reportHasTemplateClass);

                // Same pair of classes as REPORT_HAS_TEMPLATE, but with OneOne cardinality on both
                // ends.
                IECRelationshipClass reportHasDefaultTemplateClass = new ECRelationshipClass(EC_REPORT_HAS_DEFAULT_TEMPLATE_CLASSNAME);
                reportHasDefaultTemplateClass.Source.Cardinality = RelationshipCardinality.OneOne;
                reportHasDefaultTemplateClass.Source.AddClass(reportClass);
                reportHasDefaultTemplateClass.Target.Cardinality = RelationshipCardinality.OneOne;
                reportHasDefaultTemplateClass.Target.AddClass(reportTemplateClass);
                reportHasDefaultTemplateClass.Target.IsPolymorphic = true;
             
                m_ecReportSchemma.AddClass(reportHasDefaultTemplateClass);


                // Create relation class to relate category to report
                IECRelationshipClass categoryReportRelation = new ECRelationshipClass(CATEGORY_HAS_EC_REPORT_CLASSNAME);
                // One category is the source of zero or more reports; unlike the template
                // relationships, the target is not marked polymorphic.
                categoryReportRelation.Source.Cardinality = RelationshipCardinality.OneOne;
                categoryReportRelation.Source.AddClass(reportCategoryClass);
                categoryReportRelation.Target.Cardinality = RelationshipCardinality.ZeroMany;
                categoryReportRelation.Target.AddClass(reportClass);
     
                m_ecReportSchemma.AddClass(categoryReportRelation);


                // Every factory's class is made a subclass of the generic template class before it
                // is added, so it fits the template relationships above.
                if (m_reportTemplateFactories != null)
                {
                    IECClass templateClass;

                    foreach (IECReportTemplateFactory factory in m_reportTemplateFactories)
                    {
                        templateClass = factory.ReportTemplateClass;
                        // Mutates the class object the factory exposes; if a factory returns the
                        // same object each time, it is this single object that gets the base
                        // class.
                        templateClass.AddBaseClass(reportTemplateClass);//base on generice report template class.....
                        m_ecReportSchemma.AddClass(templateClass);
                    }
                }
                // Called once, after every class including the factory classes has been added.
                m_ecReportSchemma.TrimToSize();
            }

            // Returns the cached instance, so every caller shares one schema object.
            return m_ecReportSchemma;
        }

       #endregion
    }
}
