/*
 * Wraps a category instance so the reporting tree can read its name, label and parent, and search
 * beneath it. Parentage is stored only in each child's BASE_CATEGORY_ID property. Children are
 * therefore found by scanning every category the report server holds for one whose parent id
 * equals this instance's id. Any property change is passed to the server, and the presentation
 * form is then refreshed.
 */
using Bentley.ECObjects.Instance;
using System.Collections.Generic;

namespace Bentley.EC.ReportingServices
{
    public class ECReportCategory : IECReportCategory
    {
        /// <summary>
        /// Created on first read of Reports; nothing in this class adds to it, so whoever builds
        /// the tree must fill it.
        /// </summary>
        private IList<IECReport> m_reports;
        private IECInstance m_categoryInstance;

        public ECReportCategory(IECInstance inst)
        {
            m_categoryInstance = inst;
            inst.ECPropertyValueChanged += new ECPropertyValueChangedHandler(ECReportCategory_ECPropertyValueChanged);
        }

        public IECInstance Instance
        {
            get
            {
                return m_categoryInstance;
            }
        }
        public string Name
        {
            get
            {
                return m_categoryInstance["CATEGORY_NAME"].StringValue;
            }
        }

        public string DisplayLabel
        {
            get
            {
                return m_categoryInstance["DISPLAY_LABEL"].StringValue;
            }
        }


        
        public IECReportCategory BaseCategory
        {
            get 
            {
                IECPropertyValue baseCategoryId = m_categoryInstance["BASE_CATEGORY_ID"];
                // A null BASE_CATEGORY_ID marks a root category; otherwise the stored id is
                // resolved through the report server on every read.
                if (baseCategoryId.IsNull)
                    return null;
                return ECReportServer.Instance.GetCategoryById(baseCategoryId.StringValue);
            }
            set 
            {
                // A null value is ignored rather than clearing the id, so this setter cannot turn
                // a subcategory back into a root.
                if (null == value)
                    return;
                m_categoryInstance["BASE_CATEGORY_ID"].StringValue = value.Instance.InstanceId;
            }
        }

        public IList<IECReport> Reports
        {
            get
            {
                if (null == m_reports)
                {
                    m_reports = new List<IECReport>();
                }
                return m_reports;
            }
        }

        public  IList<IECReportCategory> Subcategories
        {
            get
            {
                // Built fresh on each access, so adding to the returned list does not change the
                // hierarchy.
                IList<IECReportCategory> subCategories = new List<IECReportCategory>();
                foreach (IECReportCategory category in ECReportServer.Instance.Categories)
                {
                    if (
                        (null != category.BaseCategory)
                        && (category.BaseCategory.Instance.InstanceId == this.Instance.InstanceId)
                        )
                    {
                        subCategories.Add(category);
                    }
                }
                return subCategories;
            }
        }

        private void ECReportCategory_ECPropertyValueChanged(object sender, ECPropertyValueChangedEventArgs args)
        {
            ECReportServer.Instance.UpdateCategory(this);
            Bentley.EC.ReportingServices.UI.ECReportUI.CurrentECReportPresentationForm.Refresh();
        }

        /// <summary>
        /// Checks all of this category's own reports first, using exact case-sensitive name
        /// equality, before descending into any subcategory; the first match in that order wins.
        /// </summary>
        public IECReport FindReportByName(string reportName, bool findInSubcategory)
        {
            foreach (IECReport report in Reports)
            {

                if (report.Name == reportName)
                    return report;

            }
            if (findInSubcategory)
            {
                IECReport childCategoryReport = null;
                foreach (IECReportCategory aSubCategory in Subcategories)
                {
                    childCategoryReport = aSubCategory.FindReportByName(reportName, findInSubcategory);
                    if (null != childCategoryReport)
                        return childCategoryReport;
                }
            }
            return null;
        }

        /// <summary>
        /// Names compare case-insensitively here, unlike FindReportByName; with findInSubcategory
        /// false, a grandchild named "Costs" is not found.
        /// </summary>
        public  IECReportCategory FindSubcategoryByName(string categoryName, bool findInSubcategory)
        {
            // Read once and reused for both passes, because each read of Subcategories rescans
            // every category on the server.
            IList<IECReportCategory> subCategories = Subcategories;
            foreach (IECReportCategory subCategory in subCategories)
            {
                if (subCategory.Name.Equals(categoryName, System.StringComparison.OrdinalIgnoreCase))
                    return subCategory;
            }
            if (findInSubcategory)
            {
                IECReportCategory subCategory = null;
                foreach (IECReportCategory childCategory in subCategories)
                {
                    subCategory = childCategory.FindSubcategoryByName(categoryName, findInSubcategory);
                    if (subCategory != null)
                        return subCategory;
                }
            }
            return null;
        }
    }
}
