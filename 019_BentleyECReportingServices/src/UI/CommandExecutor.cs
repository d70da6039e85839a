using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Globalization;
using Bentley.Collections;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.AbstractUI;
using Bentley.UI.Controls.WinForms;
using Bentley.UI.Mdi.ECDesktop.Framework.AUI;
using Bentley.UI.Mdi.ECDesktop.Infrastructure;
using Bentley.Logging;
using Bentley.Exceptions;
using System.IO;

namespace Bentley.EC.ReportingServices.UI
    {
    /// <summary>
    /// Use this class to implement IAUICommandExecutorExtension.
    /// </summary>
    public class CommandExecutor : IAUICommandExecutorExtension
        {
        /// <summary>
        /// Shared singleton clipboard, so a Cut or Copy done through one executor instance is what
        /// a Paste through any other instance sees.
        /// </summary>
        ClipboardManager m_clipboardManager;
        /// <summary>
        /// Initializes a new instance of the CommandExecutor class.
        /// </summary>
        public CommandExecutor()
            {
            m_clipboardManager = ClipboardManager.Instance;
            }

        #region IAUICommandExecutorExtension Members

        /// <summary>
        /// CommandExecutor Function
        /// </summary>
        public bool ExecuteCommand(RepositoryConnection connection, string commandID, IExtendedParameters parameters)
            {
            // Returning false reports the command as unhandled, so the host can offer it to other
            // extensions. Nothing is touched while the report server is absent.
            if (ECReportServer.Instance == null) // This means the reporting services were not installed.
                {
                return false;
                }

            // Stays null for every command except "ReportTemplateMenuItem", so the menu refresh at
            // the end receives a null node for those.
            NavNode node = null;

            switch (commandID)
                {
                case "NewCategory":
                    addCategory();
                    break;
                case "NewReport":
                    addReport();
                    break;
                case "Edit":
                    editReportObject();
                    break;
                case "Cut":
                    cutReportObject();
                    break;
                case "Copy":
                    copyReportObject();
                    break;
                case "Paste":
                    pasteReportObject();
                    break;
                case "Delete":
                    deleteReportObject();
                    break;
                case "ReportTemplateMenuItem":
                    // Both parameters are read with "as", so a missing or mistyped entry reaches
                    // GenerateReport as null rather than throwing here.
                    node = parameters["DISPLAY_ITEM"] as NavNode;

                    IECReport report = ECReportNavigationProvider.GetReportObjectFromNavNode(node);
                    IECReportTemplate template = parameters["TEMPLATE_ARG"] as IECReportTemplate;
                    try
                        {
                        // The template is applied to the report behind the clicked node; the third
                        // argument is passed as null.
                        ECReportServer.Instance.GenerateReport(report, template, null);

                        // The report generation failed because the current extension had an exception
                        } catch (FileNotFoundException fnfe)
                        {
                        // handle report generation exception
                        HandlingPolicy.Apply(fnfe);
                        // raise UI error
                            {
                            string message = LocalizedStrings.CannotLoadExtension + "\n\n" + fnfe.Message;
                            RightToLeftAwareMessageBox.Show(message, LocalizedStrings.CannotLoadExtensionCaption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                            }
                        } catch(Exception e)
                        {
                        // handle report generation exception
                        HandlingPolicy.Apply(e);
                        // raise UI error
                        RightToLeftAwareMessageBox.Show(LocalizedStrings.ErrorGeneratingReport, LocalizedStrings.ErrorGeneratingReportCaption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);

                        }
                    break;
                default:
                    return false; //we did not handle this command - return false
                }
            // This runs after every handled command, even when report generation failed, because
            // both catch blocks swallow the exception. Command enablement such as Paste therefore
            // always reflects the new clipboard and selection.
            ECReportsContextMenuProvider.Instance.UpdateAUICommandItems(node);
            return true; //we handled this command - return true
            }

        /// <summary>
        /// Handles "Edit" commands: "Edit" applies to both ECReports and ECReportCategories.
        /// </summary>
        private static void editReportObject()
            {
            if (ECReportUI.LastSelectedObject == null)
                {
                return;
                }
            
            // This is a reference comparison: LastSelectedObject must be the same instance that
            // was stored as LastSelectedReport.
            if (ECReportUI.LastSelectedObject == ECReportUI.LastSelectedReport)
                {
                IECReport editedReport = ECReportUI.ShowEditReportForm(ECReportUI.LastSelectedReport, LocalizedStrings.EditReport);
                if (editedReport != null)
                    {
                    ECReportServer.Instance.UpdateReport(editedReport);
                    // The selection is re-pointed at the edited instance, because the later
                    // reference comparisons in Edit and Delete must match it.
                    ECReportUI.LastSelectedReport = editedReport;
                    ECReportUI.LastSelectedObject = editedReport;
                    }
                }
            
            // This is not an else branch. After a report edit, LastSelectedObject points at the
            // report, so this test can only succeed when a category was selected.
            if (ECReportUI.LastSelectedObject == ECReportUI.LastSelectedCategory)
                {
                IECReportCategory editedCategory = ECReportUI.ShowEditReportCategoryForm(ECReportUI.LastSelectedCategory, LocalizedStrings.EditCategory);
                if (editedCategory != null)
                    {
                    ECReportServer.Instance.UpdateCategory(editedCategory);
                    ECReportUI.LastSelectedCategory = editedCategory;
                    ECReportUI.LastSelectedObject = editedCategory;
                    }
                }

            //Refreshes the current panel and erases all tabs
            ECReportUI.CurrentECReportPresentationForm.Refresh();
            }
        
        /// <summary>
        /// Handles the "New Category" request, inserting a new category into the catalog. Updates the UI accordingly.
        /// </summary>
        private static void addCategory()
            {
            // A fresh REPORT_CATEGORY instance. Its parent id is filled in before the dialog
            // opens, so the form sees where the category will go.
            IECReportCategory category = new ECReportCategory(ECReportServer.Instance.ReportSchema["REPORT_CATEGORY"].CreateInstance());

            if (ECReportUI.LastSelectedCategory != null)
                {
                // The new category becomes a child of the currently selected category.
                category.Instance["BASE_CATEGORY_ID"].StringValue = ECReportUI.LastSelectedCategory.Instance.InstanceId;
                }
            else
                {
                category.Instance["BASE_CATEGORY_ID"].StringValue = ""; // root category has no base
                }
            // The form's return value replaces the category; a null result makes the following
            // addCategory call a no-op.
            category = ECReportUI.ShowEditReportCategoryForm(category, LocalizedStrings.CreateNewCategory);
            addCategory(category);
            }

        private static void addCategory(IECReportCategory category)
            {
            addCategory(category, true);
            }

        /// <summary>
        /// Pass setBaseCategory as false when the caller has already set BaseCategory, as the paste
        /// paths do; otherwise the parent is overwritten with the current selection. A null
        /// category is ignored.
        /// </summary>
        private static void addCategory(IECReportCategory category, bool setBaseCategory)
            {
            if (category != null)
                {
                if (setBaseCategory && ECReportUI.LastSelectedCategory != null)
                    {
                    category.BaseCategory = ECReportUI.LastSelectedCategory;
                    }

                ECReportServer.Instance.AddCategory(category);

                // The new category becomes the selection, so a following New Category or Paste
                // goes inside it.
                ECReportUI.LastSelectedCategory = category;
                ECReportUI.LastSelectedObject = category;
                // The tree is refreshed before the node lookup below, so the key can resolve to a
                // node for the category that was just added.
                ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.Refresh(true);

                // Select category in UI afterwards, don't attempt to do so if we save the category data.
                var nodeKey = new ECTypedKey("Bentley.EC.ReportingServices.UI.TypeSystem", "REPORT_CATEGORY", category.Instance.InstanceId);
                var service = NavigationServiceFactory.GetService();
                // The key is built from the InstanceId that AddCategory left on the instance, so
                // the add must happen before this lookup.
                var node = service.GetNodeFromKey(ECReportServer.Instance.ReportsConnection, nodeKey);

                ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectNode(ECReportServer.Instance.ReportsConnection, node);
                }
            }

        /// <summary>
        /// Handles the "New Report" request, inserting a new report into the catalog. Updates the UI accordingly.
        /// </summary>
        private static void addReport()
            {
            // A fresh REPORT instance; no category is set here, so any category assignment must
            // come from the edit form.
            IECReport report = new ECReport(ECReportServer.Instance.ReportSchema["REPORT"].CreateInstance());

            report = ECReportUI.ShowEditReportForm(report, LocalizedStrings.CreateNewReport);
            addReport(report);
            }

        /// <summary>
        /// Adds a report whose Category is already set, makes it the selection, and selects its
        /// node after refreshing the tree. A null report is ignored.
        /// </summary>
        private static void addReport(IECReport report)
            {
            if (report != null)
                {
                ECReportServer.Instance.AddReport(report);
                ECReportUI.LastSelectedReport = report;
                ECReportUI.LastSelectedObject = report;
                ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.Refresh(true);

                // Select report in UI afterwards, don't attempt to do so if we save the report data.
                var nodeKey = new ECTypedKey("Bentley.EC.ReportingServices.UI.TypeSystem", "REPORT", report.Instance.InstanceId);
                var service = NavigationServiceFactory.GetService();
                // The lookup must follow the refresh above, because the tree only contains the new
                // report after Refresh(true).
                var node = service.GetNodeFromKey(ECReportServer.Instance.ReportsConnection, nodeKey);

                ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectNode(ECReportServer.Instance.ReportsConnection, node);
                }
            }

        /// <summary>
        /// Handles the "Delete" request, removing an object from the catalog. Affected object can be a report or category.
        /// </summary>
        private void deleteReportObject()
            {
            // Deletes whichever of the selected report or category is identical to
            // LastSelectedObject, and only after a Yes confirmation.
            if (ECReportUI.LastSelectedObject == null)
                {
                return;
                }
            string confirmMessage;
            DialogResult choice;
            
            // If ECReport was selected, ask if they want to delete the report 
            if (ECReportUI.LastSelectedObject == ECReportUI.LastSelectedReport)
                {
                confirmMessage = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.AreYouSureYouWantToDelete, ECReportUI.LastSelectedReport.Name);
                choice = RightToLeftAwareMessageBox.Show(confirmMessage, LocalizedStrings.ConfirmReportDelete,
                    MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                if (choice == DialogResult.Yes)
                    {
                    // The parent is read before the delete, while the selected node still exists.
                    // Afterwards the selection moves to the parent instead of to a vanished node.
                    NavNode parentNode = NavigationServiceFactory.GetService().GetParent(ECReportServer.Instance.ReportsConnection, ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectedNode, null);
                    if (parentNode == null)
                        {
                        // If parent is null, select current node, it is a root and deleting the root can be tricky
                        parentNode = ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectedNode;
                        }

                    // Remove the selected report from the clipboard if it exists.
                    if (m_clipboardManager.ClipboardCut != null)
                        {
                        IECReport cutReport = m_clipboardManager.ClipboardCut as IECReport;
                        if (cutReport != null)
                            {
                            if (cutReport.Instance.InstanceId == ECReportUI.LastSelectedReport.Instance.InstanceId)
                                {
                                m_clipboardManager.ClipboardCut = null;
                                }
                            }
                        }
                    if (m_clipboardManager.ClipboardCopy != null)
                        {
                        IECReport copyReport = m_clipboardManager.ClipboardCopy as IECReport;
                        if (copyReport != null)
                            {
                            if (copyReport.Instance.InstanceId == ECReportUI.LastSelectedReport.Instance.InstanceId)
                                {
                                m_clipboardManager.ClipboardCopy = null;
                                }
                            }
                        }

                    // After a report delete, LastSelectedReport is cleared, but LastSelectedObject
                    // still holds the deleted report.
                    ECReportServer.Instance.DeleteReport(ECReportUI.LastSelectedReport);
                    ECReportUI.LastSelectedReport = null;
                    ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.Refresh(true);
                    ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectNode(ECReportServer.Instance.ReportsConnection, parentNode);
                }
                // Whatever the answer, a selected report ends the method here, so a report and a
                // category are never both deleted.
                return;
            }
            // if ECReportCategory was selected, ask if they want to delete the category 
            if (ECReportUI.LastSelectedObject == ECReportUI.LastSelectedCategory)
                {
                confirmMessage = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.AreYouSureYouWantToDeleteCategory, ECReportUI.LastSelectedCategory.Name);
                choice = RightToLeftAwareMessageBox.Show(confirmMessage, LocalizedStrings.ConfirmCategoryDelete,
                    MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                if (choice == DialogResult.Yes)
                    {
                    NavNode parentNode = NavigationServiceFactory.GetService().GetParent(ECReportServer.Instance.ReportsConnection, ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectedNode, null);
                    if (parentNode == null)
                        {
                        //if parent is null, selected the current node, it is a root and deleting the root can be tricky
                        parentNode = ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectedNode;
                        }

                    // For categories, the clipboard is not checked. A cut or copied category that
                    // was deleted here is caught later by the id lookup in Paste.
                    ECReportServer.Instance.DeleteCategory(ECReportUI.LastSelectedCategory);
                    ECReportUI.LastSelectedCategory = null;
                    if (parentNode == null)
                        {
                        return;
                        }

                    ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.Refresh(true);
                    ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectNode(ECReportServer.Instance.ReportsConnection, parentNode);
                    }
                return;
                }
            // This is reached only when LastSelectedObject is neither the selected report nor the
            // selected category, so the selection is reset.
            ECReportUI.LastSelectedObject = null;
            }

        /// <summary>
        /// Handles the "Cut" request, cutting an object from the catalog and placing it in the clipboard for moving. Affected object can be a report or category.
        /// </summary>
        private void cutReportObject()
            {
            if (ECReportUI.LastSelectedObject == null)
                {
                return;
                }
            
            // The cut object only remembers what to move. Nothing changes in the catalog until
            // Paste, and setting this clears any copied object.
            m_clipboardManager.ClipboardCut = ECReportUI.LastSelectedObject;
            }

        /// <summary>
        /// Handles the "Copy" request, making a copy of an object from the catalog and placing it in the clipboard. Affected object can be a report or category.
        /// </summary>
        private void copyReportObject()
            {
            if (ECReportUI.LastSelectedObject == null)
                {
                return;
                }

            // Setting the copy clears any pending cut, so the clipboard holds at most one object.
            m_clipboardManager.ClipboardCopy = ECReportUI.LastSelectedObject;
            }

        /// <summary>
        /// Handles the "Paste" request, using the contents of the clipboard to place a moved
        /// or copied object into the catalog under the currently selected category. The pasted object can be a report or a category.
        /// </summary>
        private void pasteReportObject()
            {
            // Paste always targets ECReportUI.LastSelectedCategory, which every branch below
            // dereferences.
            if (m_clipboardManager.IsClipboardEmpty())
                {
                return;
                }

            string message = string.Empty;
            string title = string.Empty;

            // A cut takes precedence, although the ClipboardManager setters never leave both a cut
            // and a copy set.
            if (m_clipboardManager.ClipboardCut != null)
                {
                // MOVE REPORT
                if (m_clipboardManager.ClipboardCut is IECReport)
                    {
                    // First make sure the report exists via id lookup
                    if (ECReportServer.Instance.GetReportById((m_clipboardManager.ClipboardCut as IECReport).Instance.InstanceId) == null)
                        {
                        // No idea how/why the report doesn't exist, but just clear out the clipboard as a fail safe
                        m_clipboardManager.ClearClipboard();
                        return;
                        }

                    var report = m_clipboardManager.ClipboardCut as IECReport;

                    // If the category contains the report and the user tries to paste an id through the cut
                    if (report.Category != null && report.Category.Instance.InstanceId == ECReportUI.LastSelectedCategory.Instance.InstanceId)
                        {
                        message = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.CannotMoveReport, report.Name);
                        title = LocalizedStrings.ErrorMovingReport;

                        RightToLeftAwareMessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                        m_clipboardManager.ClearClipboard();
                        return;
                        }

                    // A report with the same name in the target is deleted only after the user
                    // answers Yes. Answering No abandons the move and empties the clipboard.
                    if (!isReportUniqueForCategory(report.Name, ECReportUI.LastSelectedCategory))
                        {
                        // The user needs to know that they're going to replace a report with the one they cut to the clipboard
                        message = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.CategoryAlreadyHasReport, report.Name);
                        title = LocalizedStrings.ConfirmReportReplace;
                        // Don't add the report and delete it if they cancel out.
                        DialogResult choice = RightToLeftAwareMessageBox.Show(message, title,
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                        if (choice == DialogResult.No)
                            {
                            m_clipboardManager.ClearClipboard();
                            return;
                            }

                        // If the user decided to continue, remove the report in the existing category with the same name as the report in the clipboard.
                        removeReportFromCategory(report.Name, ECReportUI.LastSelectedCategory);
                        }

                    // Make a copy of the instance data from the rebuilt report and remove the Instance Id.
                    IECInstance newInstance = (IECInstance)((ICloneable)report.Instance).Clone();
                    newInstance.InstanceId = "";

                    // Clone the report.
                    IECReport newReport = new ECReport(newInstance);
                    // Templates and the default template are copied explicitly, because they are
                    // not taken from the cloned instance.
                    newReport.SetSupportedTemplates(report.SupportedTemplates);
                    newReport.DefaultTemplate = report.DefaultTemplate;

                    // Set the report's new parent and add the report.
                    newReport.Category = ECReportUI.LastSelectedCategory;

                    // Delete the cut report and clear the clipboard to avoid unintential multiple moves of the one report (and to avoid invalid data)
                    ECReportServer.Instance.DeleteReport(report);

                    // Update UI.
                    addReport(newReport);

                    // The clipboard is cleared after a move, because the cut object now refers to
                    // a deleted report.
                    m_clipboardManager.ClearClipboard();
                    return;
                    }

                // MOVE CATEGORY
                if (m_clipboardManager.ClipboardCut is IECReportCategory)
                    {
                    // First make sure the category exists via id lookup
                    if (ECReportServer.Instance.GetCategoryById((m_clipboardManager.ClipboardCut as IECReportCategory).Instance.InstanceId) == null)
                        {
                        //No idea how/why the category doesn't exist, but just clear out the clipboard as a fail safe
                        m_clipboardManager.ClearClipboard();
                        return;
                        }

                    IECReportCategory category = m_clipboardManager.ClipboardCut as IECReportCategory;

                    // If the category is being pasted within itself or the category contains the category with the same name. Yikes.
                    if (category.BaseCategory != null && category.BaseCategory.Instance.InstanceId == ECReportUI.LastSelectedCategory.Instance.InstanceId
                        || isSameOrDescendantCategory(ECReportUI.LastSelectedCategory, category))
                        {
                        message = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.CannotMoveCategory, category.Name);
                        title = LocalizedStrings.ErrorMovingCategory;

                        RightToLeftAwareMessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                        m_clipboardManager.ClearClipboard();
                        return;
                        }

                    // On a name clash confirmed with Yes, the two categories are merged. The
                    // existing contents go into the cut category, and the existing category is
                    // then deleted.
                    if (!isCategoryUniqueForCategory(category.Name, ECReportUI.LastSelectedCategory))
                        {
                        // The user needs to know that the category they're going to replace a category by name with the one they cut to the clipboard
                        message = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.CategoryContainsCategory, category.Name);
                        title = LocalizedStrings.ConfirmCategoryReplace;
                        // Don't add the category and delete it if they cancel out.
                        DialogResult choice = RightToLeftAwareMessageBox.Show(message, title,
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                        if (choice == DialogResult.No)
                            {
                            m_clipboardManager.ClearClipboard();
                            return;
                            }

                        // If the user decided to continue, move anything in the target category's subcategory with the same name into the clipboard's category
                        // and delete the existing subcategory.
                        IECReportCategory subCategory = ECReportUI.LastSelectedCategory.FindSubcategoryByName(category.Name, false);

                        // Move the contents of the existing category into the category being replaced in the clipboard.
                        moveReportsAndCategoriesToCategory(subCategory, category);

                        // The existing subcategory is deleted only after its contents have been
                        // moved out.
                        ECReportServer.Instance.DeleteCategory(subCategory);
                        }

                    // Set the category's new parent.
                    category.BaseCategory = ECReportUI.LastSelectedCategory;

                    // Sync the database with the change.
                    ECReportServer.Instance.UpdateCategory(category);

                    // Database is synced, refresh and select it in the UI
                    ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.Refresh(true);

                    var nodeKey = new ECTypedKey("Bentley.EC.ReportingServices.UI.TypeSystem", "REPORT_CATEGORY", category.Instance.InstanceId);
                    var service = NavigationServiceFactory.GetService();
                    var node = service.GetNodeFromKey(ECReportServer.Instance.ReportsConnection, nodeKey);

                    ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectNode(ECReportServer.Instance.ReportsConnection, node);

                    // The clipboard is cleared so the same cut cannot be pasted twice.
                    m_clipboardManager.ClearClipboard();
                    return;
                    }
                }
            else if (m_clipboardManager.ClipboardCopy != null)
                {
                // COPY REPORT
                if (m_clipboardManager.ClipboardCopy is IECReport)
                    {
                    // First make sure the report exists via id lookup
                    if (ECReportServer.Instance.GetReportById((m_clipboardManager.ClipboardCopy as IECReport).Instance.InstanceId) == null)
                        {
                        // A copy that no longer exists only shows an error. The clipboard is kept,
                        // unlike in the cut path.
                        message = LocalizedStrings.CopyingReportErrorMsg;
                        title = LocalizedStrings.ErrorCopyingReport;

                        RightToLeftAwareMessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                        return;
                        }

                    // The target category is fetched again by id rather than taken from the
                    // selection object. The clipboard is not cleared, so the same copy can be
                    // pasted repeatedly.
                    pasteCopiedReportToCategory(m_clipboardManager.ClipboardCopy as IECReport, ECReportServer.Instance.GetCategoryById(ECReportUI.LastSelectedCategory.Instance.InstanceId));
                    return;
                    }

                // COPY CATEGORY
                if (m_clipboardManager.ClipboardCopy is IECReportCategory)
                    {
                    IECReportCategory category = m_clipboardManager.ClipboardCopy as IECReportCategory;
                    // First make sure the category exists via id lookup
                    if (ECReportServer.Instance.GetCategoryById(category.Instance.InstanceId) == null)
                        {
                        message = LocalizedStrings.CopyingCategoryErrorMsg;
                        title = LocalizedStrings.ErrorCopyingCategory;

                        RightToLeftAwareMessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                        return;
                        }

                    // Copying a category into itself or into any of its descendants is refused.
                    if (isSameOrDescendantCategory(ECReportUI.LastSelectedCategory, category))
                        {
                        message = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.CopyingCategoryErrorMsg2, category.Name);
                        title = LocalizedStrings.ErrorCopyingCategory;

                        RightToLeftAwareMessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                        return;
                        }

                    // True means the user is asked at most once about a name clash, at the top
                    // level.
                    pasteCopiedCategoryToCategory(category, ECReportUI.LastSelectedCategory, true);
                    }
                }
            }

        /// <summary>
        /// Adds a clone of the report to the target under a fresh instance. Pasting into the
        /// report's own category renames the clone instead of asking, while any other category asks
        /// before replacing a same-name report.
        /// </summary>
        private static void pasteCopiedReportToCategory(IECReport copiedReport, IECReportCategory targetCategory)
            {
            IECInstance newInstance = (IECInstance)((ICloneable)copiedReport.Instance).Clone();
            newInstance.InstanceId = "";

            string message = string.Empty;
            string title = string.Empty;

            // Special case: drag/drop or copy/paste back into the category it came from
            if (copiedReport.Category.Instance.InstanceId == targetCategory.Instance.InstanceId)
                {
                // Here "message" holds the chosen name, not a message. For example, "Sales"
                // becomes "Copy of Sales" when "Sales" already exists.
                message = getUniqueReportNameForCategory(copiedReport.Name, targetCategory);
                if (message != copiedReport.Name) // Only update the values if a rename is necessary.
                    {
                    // NAME and DISPLAY_LABEL are both set to the new name, so the tree label
                    // matches the name used for clash checks.
                    newInstance["NAME"].StringValue = message;
                    newInstance["DISPLAY_LABEL"].StringValue = message;
                    }
                }
            else
                {
                if (!isReportUniqueForCategory(copiedReport.Name, targetCategory))
                    {
                    message = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.ThisCategoryAlreadyContainsReport, copiedReport.Name);
                    title = LocalizedStrings.ConfirmReportReplace;

                    DialogResult choice = RightToLeftAwareMessageBox.Show(message, title,
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                    if (choice == DialogResult.No)
                        {
                        // Answering No leaves the target unchanged and creates no clone.
                        return;
                        }

                    removeReportFromCategory(copiedReport.Name, targetCategory);
                    }
                }

            // Clone the report.
            IECReport newReport = new ECReport(newInstance);
            newReport.SetSupportedTemplates(copiedReport.SupportedTemplates);
            newReport.DefaultTemplate = copiedReport.DefaultTemplate;
            // The category must be set before addReport, because addReport does not assign a
            // parent.
            newReport.Category = targetCategory;   // Set the report's new parent.

            addReport(newReport);
            }

        /// <summary>
        /// Copies a category and its whole subtree under targetCategory, recursing through
        /// subcategories. On a name clash outside the source's own parent, the same-name category
        /// already in the target is reused and merged into rather than replaced. queryUser is true
        /// only for the first call.
        /// </summary>
        private void pasteCopiedCategoryToCategory(IECReportCategory copiedCategory, IECReportCategory targetCategory, bool queryUser)
            {
            IECInstance newInstance = (IECInstance)((ICloneable)copiedCategory.Instance).Clone();
            newInstance.InstanceId = "";

            string message = string.Empty;

            IECReportCategory newCategory = null;

            // Special case: drag/drop or copy/paste back into the category it came from
            if (copiedCategory.BaseCategory != null && copiedCategory.BaseCategory.Instance.InstanceId == targetCategory.Instance.InstanceId)
                {
                message = getUniqueCategoryNameForCategory(copiedCategory.Name, targetCategory);
                // The rename is checked against CATEGORY_NAME on the clone, which is the field
                // used for category names.
                if (message != newInstance["CATEGORY_NAME"].StringValue) // Only update the values if a rename is necessary.
                    {
                    newInstance["CATEGORY_NAME"].StringValue = message;
                    newInstance["DISPLAY_LABEL"].StringValue = message;
                    }

                // Clone the category.
                newCategory = new ECReportCategory(newInstance);
                // Set the category's new parent.
                newCategory.BaseCategory = targetCategory;

                // Only the first copied category needs to have the UI updated, the recursive calls to this function
                // use the copiedCategory's parent to find the copiedCategory's name within be (possibly different) target category
                addCategory(newCategory, false);
                }
            else
                {
                if (!isCategoryUniqueForCategory(copiedCategory.Name, targetCategory))
                    {
                    if (queryUser)
                        {
                        #region DRAG DROP WORKAROUND CODE
                        // Drag/drop in AUI trees can ask twice whether it should replace a category with the same name,
                        // so the user is only asked once and the recursive calls don't ask again.

                        // Queries user to see whether they want to replace the category or not.
                        message = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.ThisCategoryAlreadyContainsCategory, copiedCategory.Name);
                        DialogResult choice = RightToLeftAwareMessageBox.Show(ECReportUI.CurrentECReportPresentationForm, message, "Confirm Category Replace",
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);

                        // Any answer other than Yes stops the copy of this category and everything
                        // beneath it.
                        if (choice != DialogResult.Yes)
                            {
                            return;
                            }

                        // After one Yes, recursive calls for the subtree merge silently, because
                        // they receive false.
                        queryUser = false;
                        #endregion
                        }

                    // For each report in the existing target category that has a report of the same name in the copied category, remove the target category's report.
                    IECReportCategory existingTargetCategory = targetCategory.FindSubcategoryByName(copiedCategory.Name, false);

                    // Only reports in the existing category whose names also occur in the copied
                    // category are removed, so the copied reports can take their place.
                    foreach (IECReport report in existingTargetCategory.Reports)
                        {
                        if (copiedCategory.FindReportByName(report.Name, false) != null)
                            {
                            removeReportFromCategory(report.Name, existingTargetCategory);
                            }
                        }

                    newCategory = existingTargetCategory;

                    // The reused category takes the copied category's display label. The label is
                    // changed on the instance only, and no update call follows here.
                    newCategory.Instance["DISPLAY_LABEL"].StringValue = copiedCategory.DisplayLabel;

                    // This only reselects and refreshes the node; false keeps its parent
                    // unchanged.
                    updateCategoryNode(newCategory, false);
                    }
                else
                    {
                    // Clone the category.
                    newCategory = new ECReportCategory(newInstance);
                    // Set the category's new parent.
                    newCategory.BaseCategory = targetCategory;

                    // Only the first copied category needs to have the UI updated, the recursive calls to this function
                    // use the copiedCategory's parent to find the copiedCategory's name within be (possibly different) target category
                    addCategory(newCategory, false);
                    }
                }

            // Each report listed under the source category is cloned under newCategory as a pasted
            // report is. Each call refreshes the tree and changes the selection.
            foreach (IECReport report in copiedCategory.Reports)
                {
                pasteCopiedReportToCategory(report, newCategory);
                }

            IList<IECReportCategory> subCategories = copiedCategory.Subcategories;
            foreach (IECReportCategory childCategory in subCategories)
                {
                // The recursion targets newCategory, which is either the fresh clone or the merged
                // existing category, so the subtree keeps its shape.
                pasteCopiedCategoryToCategory(childCategory, newCategory, queryUser);
                }
            }

        /// <summary>
        /// Move reports and categories in "fromCategory" to "toCategory"
        /// </summary>
        /// <param name="fromCategory"></param>
        /// <param name="toCategory"></param>
        private void moveReportsAndCategoriesToCategory(IECReportCategory fromCategory, IECReportCategory toCategory)
            {
            moveCategoriesToCategory(fromCategory, toCategory);
            moveReportsToCategory(fromCategory, toCategory);
            }

        /// <summary>
        /// A report whose name already exists in toCategory stays where it is, so no name is ever
        /// duplicated in the target.
        /// </summary>
        private static void moveReportsToCategory(IECReportCategory fromCategory, IECReportCategory toCategory)
            {
            IList<IECReport> reports = fromCategory.Reports;
            foreach (IECReport report in reports)
                {
                //check if toCategory has a conflict
                if (toCategory.FindReportByName(report.Name, false) == null)
                    {
                    report.Category = toCategory;
                    ECReportServer.Instance.UpdateReport(report);
                    }
                }

            // Erase the reports present in the source category.
            fromCategory.Reports.Clear();
            }

        /// <summary>
        /// A subcategory without a name clash is moved whole. A clashing one is merged recursively
        /// into the same-name subcategory, so a merge works at any depth.
        /// </summary>
        private void moveCategoriesToCategory(IECReportCategory fromCategory, IECReportCategory toCategory)
            {
            IList<IECReportCategory> subcategories = fromCategory.Subcategories;
            foreach (IECReportCategory category in subcategories)
                {
                IECReportCategory targetSubCategory = toCategory.FindSubcategoryByName(category.Name, false);
                //check if toCategory has a conflict
                if (targetSubCategory == null)
                    {
                    category.BaseCategory = toCategory;
                    ECReportServer.Instance.UpdateCategory(category);
                    }
                else
                    {
                    // If the subcategory exists in the target category, combine all of their files and folders
                    moveReportsAndCategoriesToCategory(category, targetSubCategory);
                    }
                }
            }

        /// <summary>
        /// Deletes the report with this name in this category only, not in its subcategories. A
        /// missing name is ignored.
        /// </summary>
        private static void removeReportFromCategory(string reportName, IECReportCategory category)
            {
            IECReport report = category.FindReportByName(reportName, false);
            if (report == null)
                {
                return;
                }

            ECReportServer.Instance.DeleteReport(report);
            }

        /// <summary>
        /// True when no direct subcategory has this name; deeper levels are not searched.
        /// </summary>
        private static bool isCategoryUniqueForCategory(string categoryName, IECReportCategory category)
            {
            return (category.FindSubcategoryByName(categoryName, false) == null);
            }

        /// <summary>
        /// True when no report directly in this category has this name.
        /// </summary>
        private static bool isReportUniqueForCategory(string reportName, IECReportCategory category)
            {
            return (category.FindReportByName(reportName, false) == null);
            }

        /// <summary>
        /// True when candidate is the ancestor category itself or lies anywhere beneath it.
        /// </summary>
        private static bool isSameOrDescendantCategory(IECReportCategory candidate, IECReportCategory ancestor)
            {
            for (IECReportCategory current = candidate; current != null; current = current.BaseCategory)
                {
                if (current.Instance.InstanceId == ancestor.Instance.InstanceId)
                    {
                    return true;
                    }
                }
            return false;
            }

        // Only use when copying and dragging, not cutting, since the cut's parent is deleted upon pasting
        private static string getUniqueReportNameForCategory(string reportName, IECReportCategory category)
            {
            if (isReportUniqueForCategory(reportName, category))
                {
                return reportName;
                }

            string modifiedReportName = "Copy of " + reportName;
            if (isReportUniqueForCategory(modifiedReportName, category))
                {
                return modifiedReportName;
                }

            // Starting at 1 means the first pre-increment yields 2. The loop ends because the
            // category holds only finitely many names.
            int copyNumber = 1;
            while (!isReportUniqueForCategory(modifiedReportName, category))
                {
                copyNumber++;
                modifiedReportName = string.Format(CultureInfo.CurrentCulture, "Copy ({0}) of {1}", copyNumber, reportName);
                }
            return modifiedReportName;
            }

        // Only use when copying and dragging, not cutting, since the cut's parent is deleted upon pasting
        private static string getUniqueCategoryNameForCategory(string categoryName, IECReportCategory category)
            {
            if (isCategoryUniqueForCategory(categoryName, category))
                {
                return categoryName;
                }

            string modifiedCategoryName = "Copy of " + categoryName;
            if (isCategoryUniqueForCategory(modifiedCategoryName, category))
                {
                return modifiedCategoryName;
                }

            int copyNumber = 1;
            while (!isCategoryUniqueForCategory(modifiedCategoryName, category))
                {
                copyNumber++;
                modifiedCategoryName = string.Format(CultureInfo.CurrentCulture, "Copy ({0}) of {1}", copyNumber, categoryName);
                }
            return modifiedCategoryName;
            }

        /// <summary>
        /// Makes the given category the current selection and selects it in the refreshed navigation UI.
        /// </summary>
        private static void updateCategoryNode(IECReportCategory category, bool setBaseCategory)
            {
            if (category != null)
                {
                if (setBaseCategory && ECReportUI.LastSelectedCategory != null)
                    {
                    category.BaseCategory = ECReportUI.LastSelectedCategory;
                    }

                ECReportUI.LastSelectedCategory = category;
                ECReportUI.LastSelectedObject = category;
                ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.Refresh(true);

                // Select category in UI afterwards, don't attempt to do so if we save the category data.
                var nodeKey = new ECTypedKey("Bentley.EC.ReportingServices.UI.TypeSystem", "REPORT_CATEGORY", category.Instance.InstanceId);
                var service = NavigationServiceFactory.GetService();
                var node = service.GetNodeFromKey(ECReportServer.Instance.ReportsConnection, nodeKey);

                ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectNode(ECReportServer.Instance.ReportsConnection, node);
                }
            }

        #endregion
        }
    }
