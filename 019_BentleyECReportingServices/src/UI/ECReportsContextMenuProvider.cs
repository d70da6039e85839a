/*
 * Builds the command lists for the reporting tree's context menus and toolbar, and hands them out
 * on request. The constructor builds the category context menu and the category toolbar once and
 * keeps them in fields, then publishes itself through the static Instance. GetCommandItems filters
 * display items by type system, instance data and class name. For a category it refreshes the
 * shared items' enabled states through UpdateAUICommandItems and returns the same category list
 * each time. For a report it builds a new list from the report's supported templates and the
 * server's template factories. Before returning either list, it stamps the requesting display item
 * into every item's CommandArgs, while GetToolBars returns the toolbar list only when the caller
 * supplies the expected plugin key.
 */
using Bentley.Collections;
using Bentley.EC.AbstractUI;
using Bentley.EC.Presentation.Navigation;
using Bentley.ECSystem.Session;

namespace Bentley.EC.ReportingServices.UI
{
    /// <summary>
    /// Implementation of IAUICommandManagerExtension and IECToolBarProvider. This class is responsible for providing the
    /// commands that are to be used in the report category and report context menus and the category toolbar.
    /// </summary>
    public class ECReportsContextMenuProvider : IAUICommandManagerExtension, IECToolBarProvider
    {
        /// <summary>
        /// Set as the constructor's last step, so it stays null until a provider is constructed and
        /// afterwards holds the most recently constructed one.
        /// </summary>
        internal static ECReportsContextMenuProvider Instance;

        /// <summary>
        /// Built once and returned for every category request, so its items are shared between
        /// requests; their Enabled flags and DISPLAY_ITEM arguments are overwritten on each call.
        /// </summary>
        private AUICommandItemList m_ecReportCategoryMenu;        
        private AUICommandItemList m_toolbarCommandItems;
        /// <summary>
        /// The context menu items whose state UpdateAUICommandItems toggles; the New Category and
        /// Edit items are not kept in fields, so they are never disabled.
        /// </summary>
        private AUICommandItem m_contextMenuNewReportCommand;
        private AUICommandItem m_contextMenuPasteCommand;
        private AUICommandItem m_contextMenuDeleteCommand;
        private AUICommandItem m_contextMenuCutCommand;
        private AUICommandItem m_contextMenuCopyCommand;

        /// <summary>
        /// Toolbar counterparts of the context menu fields above; they are toggled in step with
        /// them.
        /// </summary>
        private AUICommandItem m_toolbarNewReportCommand;
        private AUICommandItem m_toolbarPasteCommand;
        private AUICommandItem m_toolbarDeleteCommand;
        private AUICommandItem m_toolbarCutCommand;
        private AUICommandItem m_toolbarCopyCommand;

        /// <summary>
        /// Item ids shared by the category menu, the toolbar and the report menu, so the matching
        /// entries in each list carry the same name.
        /// </summary>
        internal const string NewReport_Tool_Strip_Item = "NewReport";
        internal const string Edit_Tool_Strip_Item = "Edit";
        internal const string NewCategory_Tool_Strip_Item = "NewCategory";
        internal const string Cut_Tool_Strip_Item = "Cut";
        internal const string Copy_Tool_Strip_Item = "Copy";
        internal const string Paste_Tool_Strip_Item = "Paste";
        internal const string Delete_Tool_Strip_Item = "Delete";
        /// <summary>
        /// Every template entry in the report menu uses this one id; entries are told apart only by
        /// the TEMPLATE_ARG value in their CommandArgs.
        /// </summary>
        internal const string Report_Template_Options_Tool_Strip_Item = "ReportTemplateMenuItem";

        public ECReportsContextMenuProvider()
        {
            // Both lists are built before Instance is assigned, so code reaching the provider
            // through Instance never sees unset fields.
            createContextMenuCommandItems();
            createToolbarCommandItems();
            Instance = this;
        }

        /// <summary>
        /// Creates the command items that make up the category context menu.
        /// </summary>
        private void createContextMenuCommandItems()
        {
            m_ecReportCategoryMenu = new AUICommandItemList("CategoryMenu", "Category Menu");

            // Context menu items carry their bitmap in the parameters, keyed by the image id, as
            // well as the image id string.
            AUICommandItem item = new AUICommandItem(NewCategory_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://NewFolder"), LocalizedStrings.NewCategory, LocalizedStrings.NewCategory, "ECLiteralImage://NewFolder", false, true, true);
            m_ecReportCategoryMenu.Add(item);
            m_contextMenuNewReportCommand = new AUICommandItem(NewReport_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://NewReport"), LocalizedStrings.NewReport, LocalizedStrings.NewReport, "ECLiteralImage://NewReport", false, true, true);
            m_ecReportCategoryMenu.Add(m_contextMenuNewReportCommand);

            // Separator entries pass true as the first boolean, while every command item in this
            // file passes false there.
            item = new AUICommandItem("Separator1", ExtendedParameters.Create(), "Separator", "Separator", "", true, true, true);
            m_ecReportCategoryMenu.Add(item);

            // Edit uses the constructor without parameters and has no image.
            item = new AUICommandItem(Edit_Tool_Strip_Item, LocalizedStrings.Edit, LocalizedStrings.Edit, null, false, true, true);
            m_ecReportCategoryMenu.Add(item);

            item = new AUICommandItem("Separator2", ExtendedParameters.Create(), "Separator", "Separator", "", true, true, true);
            m_ecReportCategoryMenu.Add(item);

            m_contextMenuCutCommand = new AUICommandItem(Cut_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://ClipboardCut"), LocalizedStrings.Cut, LocalizedStrings.Cut, "ECLiteralImage://ClipboardCut", false, true, true);
            m_ecReportCategoryMenu.Add(m_contextMenuCutCommand);
            m_contextMenuCopyCommand = new AUICommandItem(Copy_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://ClipboardCopy"), LocalizedStrings.Copy, LocalizedStrings.Copy, "ECLiteralImage://ClipboardCopy", false, true, true);
            m_ecReportCategoryMenu.Add(m_contextMenuCopyCommand);
            m_contextMenuPasteCommand = new AUICommandItem(Paste_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://ClipboardPaste"), LocalizedStrings.Paste, LocalizedStrings.Paste, "ECLiteralImage://ClipboardPaste", false, true, true);
            m_ecReportCategoryMenu.Add(m_contextMenuPasteCommand);

            item = new AUICommandItem("Separator3", ExtendedParameters.Create(), "Separator", "Separator", "", true, true, true);
            m_ecReportCategoryMenu.Add(item);

            m_contextMenuDeleteCommand = new AUICommandItem(Delete_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://Delete"), LocalizedStrings.Delete, LocalizedStrings.Delete, "ECLiteralImage://Delete", false, true, true);
            m_ecReportCategoryMenu.Add(m_contextMenuDeleteCommand);
        }

        /// <summary>
        /// Looks up the 16x16 image for imageId from a new ECReportImageProvider, passing a null
        /// connection and null parameters, and returns parameters that map the id to the bitmap. If
        /// the provider returns no image, or an image with no bitmap, the parameters come back
        /// empty and the item simply has no picture.
        /// </summary>
        private static IExtendedParameters GetParametersWithImage(string imageId)
        {
            IExtendedParameters imageParms = Bentley.Collections.ExtendedParameters.Create();
            Presentation.Image.ECImage image = null;
            Presentation.Image.ImageKey key = new Presentation.Image.ImageKey(imageId, new System.Drawing.Size(16, 16));
            ECReportImageProvider imageProvider = new ECReportImageProvider();
            image = imageProvider.GetImage((Bentley.ECSystem.Repository.RepositoryConnection)null, key, (IExtendedParameters)null);
            if (image != null && image.Image != null)
                imageParms.Add(imageId, image.Image);
            return imageParms;
        }

        /// <summary>
        /// Creates the command items that make up the category toolbar.
        /// </summary>
        private void createToolbarCommandItems()
        {
            // Uses the same list id as the context menu but a localized title, unlike the literal
            // title of the context menu.
            m_toolbarCommandItems = new AUICommandItemList("CategoryMenu", LocalizedStrings.CategoryMenu);

            // Toolbar items get empty parameters and only the image id string, with no preloaded
            // bitmap. New Category is the only command here left enabled from the start.
            AUICommandItem item = new AUICommandItem(NewCategory_Tool_Strip_Item, ExtendedParameters.Create(), LocalizedStrings.NewCategory, LocalizedStrings.NewCategory, "ECLiteralImage://NewFolder", false, true, true);
            m_toolbarCommandItems.Add(item);
            m_toolbarNewReportCommand = new AUICommandItem(NewReport_Tool_Strip_Item, ExtendedParameters.Create(), LocalizedStrings.NewReport, LocalizedStrings.NewReport, "ECLiteralImage://NewReport", false, true, true);
            // Starts disabled; it is enabled only once UpdateAUICommandItems sees categories and a
            // last-selected category.
            m_toolbarNewReportCommand.Enabled = false;
            m_toolbarCommandItems.Add(m_toolbarNewReportCommand);

            item = new AUICommandItem("Separator1", ExtendedParameters.Create(), "Separator", "Separator", "", true, true, true);
            m_toolbarCommandItems.Add(item);

            m_toolbarCutCommand = new AUICommandItem(Cut_Tool_Strip_Item, ExtendedParameters.Create(), LocalizedStrings.Cut, LocalizedStrings.Cut, "ECLiteralImage://ClipboardCut", false, true, true);
            m_toolbarCutCommand.Enabled = false;
            m_toolbarCommandItems.Add(m_toolbarCutCommand);
            m_toolbarCopyCommand = new AUICommandItem(Copy_Tool_Strip_Item, ExtendedParameters.Create(), LocalizedStrings.Copy, LocalizedStrings.Copy, "ECLiteralImage://ClipboardCopy", false, true, true);
            m_toolbarCopyCommand.Enabled = false;
            m_toolbarCommandItems.Add(m_toolbarCopyCommand);
            m_toolbarPasteCommand = new AUICommandItem(Paste_Tool_Strip_Item, ExtendedParameters.Create(), LocalizedStrings.Paste, LocalizedStrings.Paste, "ECLiteralImage://ClipboardPaste", false, true, true);
            m_toolbarPasteCommand.Enabled = false;
            m_toolbarCommandItems.Add(m_toolbarPasteCommand);
  
            item = new AUICommandItem("Separator3", ExtendedParameters.Create(), "Separator", "Separator", "", true, true, true);
            m_toolbarCommandItems.Add(item);

            m_toolbarDeleteCommand = new AUICommandItem(Delete_Tool_Strip_Item, ExtendedParameters.Create(), LocalizedStrings.Delete, LocalizedStrings.Delete, "ECLiteralImage://Delete", false, true, true);
            m_toolbarDeleteCommand.Enabled = false;
            m_toolbarCommandItems.Add(m_toolbarDeleteCommand);
        }

        /// <summary>
        /// Refreshes enabled states on both the context menu and the toolbar in three steps. New
        /// Report is turned off when the server has zero categories and turned on when a category
        /// was last selected; with categories but no selection, it keeps its previous state. Paste
        /// follows the clipboard. Cut, Copy and Delete are updated only for a non-null display
        /// item. For example, the root category (no BaseCategory) turns all three off, while a
        /// report turns them all on.
        /// </summary>
        internal void UpdateAUICommandItems(AUIDisplayItem displayItem)
        {
            // Requires ECReportServer.Instance to be set; GetCommandItems checks this before
            // calling.
            if (ECReportServer.Instance.Categories.Count == 0)
            {
                m_contextMenuNewReportCommand.Enabled = false;
                m_toolbarNewReportCommand.Enabled = false;
            }
            else if (ECReportUI.LastSelectedCategory != null)
            {
                m_contextMenuNewReportCommand.Enabled = true;
                m_toolbarNewReportCommand.Enabled = true;
            }

            bool clipboardEmpty = ClipboardManager.Instance.IsClipboardEmpty();
            m_contextMenuPasteCommand.Enabled = !clipboardEmpty;
            m_toolbarPasteCommand.Enabled = !clipboardEmpty;

            // With no display item, Cut, Copy and Delete keep whatever state the previous call
            // left them in.
            if (displayItem == null)
                return;

            // Both casts read the same object, and the report case is tested first, so an object
            // implementing both interfaces is handled as a report.
            IECReportCategory category = displayItem.ExtendedData["ECInstanceObject"] as IECReportCategory;
            IECReport report = displayItem.ExtendedData["ECInstanceObject"] as IECReport;

            if (report != null)
            {
                m_contextMenuCutCommand.Enabled = true;
                m_contextMenuCopyCommand.Enabled = true;
                m_contextMenuDeleteCommand.Enabled = true;
                m_toolbarCutCommand.Enabled = true;
                m_toolbarCopyCommand.Enabled = true;
                m_toolbarDeleteCommand.Enabled = true;
                return;
            }
 
            // Only a category that has a parent category can be cut, copied or deleted, and
            // anything that is neither a report nor a category disables all three.
            bool flag = ((category != null) && (category.BaseCategory != null));
            m_contextMenuCutCommand.Enabled = flag;
            m_contextMenuCopyCommand.Enabled = flag;
            m_contextMenuDeleteCommand.Enabled = flag;
            m_toolbarCutCommand.Enabled = flag;
            m_toolbarCopyCommand.Enabled = flag;
            m_toolbarDeleteCommand.Enabled = flag;            
        }

        /// <summary>
        /// Returns the context menu for a report category or report display item, or null if none applies.
        /// </summary>
        /// <param name="session">the current ECSession</param>
        /// <param name="displayItem">the item the menu is requested for</param>
        /// <param name="context"></param>
        public AUICommandItemList GetCommandItems(ECSession session, AUIDisplayItem displayItem, IExtendedParameters context)
        {
            // Each check returns null, meaning this provider offers no menu for the item.
            if (displayItem == null || displayItem.Key == null)
                return null;

            if (displayItem.Key.TypeSystem != "Bentley.EC.ReportingServices.UI.TypeSystem")
                return null;

            // Required because UpdateAUICommandItems indexes ExtendedData by this key.
            if (!displayItem.ExtendedData.ContainsKey("ECInstanceObject"))
                return null;

            if (ECReportServer.Instance == null) return null;

            AUICommandItemList commandMenu = null;

            switch (displayItem.Key.ClassName)
            {
                case "REPORT_CATEGORY":
                    // Updates the shared items before the list is returned, so the menu reflects
                    // the current clipboard, selection and item.
                    UpdateAUICommandItems(displayItem);
                    commandMenu = m_ecReportCategoryMenu;
                    break;
                
                case "REPORT":
                    // The report menu is rebuilt on every request and is not touched by
                    // UpdateAUICommandItems.
                    IECReport report = ECReportNavigationProvider.GetReportObjectFromNavNode(displayItem as NavNode);
                    commandMenu = CreateReportMenu(report);
                    break;
                
                default:
                    return null;
            }
            // Stamps this display item onto every entry of the chosen menu; for the shared
            // category list, this replaces the item stamped by the previous request.
            SetCommandArgs(commandMenu, displayItem);
            return commandMenu;
        }

        /// <summary>
        /// Adds one entry for each pair of a supported template and a factory whose runtime type
        /// name equals the template's factory name, provided the factory is also a presentation
        /// descriptor. The fixed Edit, Cut, Copy, Paste and Delete entries follow, with separators.
        /// For example, two templates each matched by one descriptor factory give ten entries: two
        /// template entries, Separator1, Edit, Separator2, Cut, Copy, Paste, Separator3 and Delete.
        /// With no match, Separator1 is skipped and seven entries remain.
        /// </summary>
        private static AUICommandItemList CreateReportMenu(IECReport report)
        {
            
            AUICommandItemList commandMenu = new AUICommandItemList("ReportMenu", "Report Menu");
            AUICommandItem commandItem = null;
            int commandCount = 0;
 
            // draw context menu from ECReportPresentationDescriptors
            foreach (IECReportTemplate template in report.SupportedTemplates) 
            {
                foreach (IECReportTemplateFactory factory in ECReportServer.Instance.TemplateFactories)
                {
                    // GetType().ToString() yields the namespace-qualified type name, so the
                    // template must store the factory's full name to match.
                    if (template.ReportTemplateFactoryName != factory.GetType().ToString())
                        continue;

                    IECReportPresentationDescriptor presentationdescriptor = factory as IECReportPresentationDescriptor;

                    if (presentationdescriptor != null)
                    {
                        // The label and tooltip come from the descriptor, and IsRightClickEnabled
                        // sits where other items pass true. The template travels in TEMPLATE_ARG,
                        // and SetCommandArgs later adds DISPLAY_ITEM to these same parameters.
                        commandItem = new AUICommandItem(Report_Template_Options_Tool_Strip_Item, presentationdescriptor.RightClickDisplay, presentationdescriptor.RightClickDisplay, "", false, presentationdescriptor.IsRightClickEnabled, true);
                        IExtendedParameters args = Bentley.Collections.ExtendedParameters.Create();
                        args.Add("TEMPLATE_ARG", template);
                        commandItem.CommandArgs = args;
                        commandCount++;
                        commandMenu.Add(commandItem);
                    }
                }
            }

            // Keeps the menu from starting with a separator when no template entries were added.
            if(commandMenu.Count > 0) // add a seperator if we have any items up top.
            {
                commandItem = new AUICommandItem("Separator1", "Separator", "Separator", "", true, true, true);
                commandMenu.Add(commandItem);
            }

            commandItem = new AUICommandItem(Edit_Tool_Strip_Item, LocalizedStrings.Edit, LocalizedStrings.Edit, "", false, true, true);
            commandMenu.Add(commandItem);

            commandItem = new AUICommandItem("Separator2", "Separator", "Separator", "", true, true, true);
            commandMenu.Add(commandItem);

            commandItem = new AUICommandItem(Cut_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://ClipboardCut"), LocalizedStrings.Cut, LocalizedStrings.Cut, "ECLiteralImage://ClipboardCut", false, true, true);
            commandMenu.Add(commandItem);
            commandItem = new AUICommandItem(Copy_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://ClipboardCopy"), LocalizedStrings.Copy, LocalizedStrings.Copy, "ECLiteralImage://ClipboardCopy", false, true, true);
            commandMenu.Add(commandItem);
            commandItem = new AUICommandItem(Paste_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://ClipboardPaste"), LocalizedStrings.Paste, LocalizedStrings.Paste, "ECLiteralImage://ClipboardPaste", false, true, true);
            // Paste is always disabled in the report menu, whereas the category menu enables it
            // from the clipboard state.
            commandItem.Enabled = false;
            commandMenu.Add(commandItem);

            commandItem = new AUICommandItem("Separator3", "Separator", "Separator", "", true, true, true);
            commandMenu.Add(commandItem);

            commandItem = new AUICommandItem(Delete_Tool_Strip_Item, GetParametersWithImage("ECLiteralImage://Delete"), LocalizedStrings.Delete, LocalizedStrings.Delete, "ECLiteralImage://Delete", false, true, true);
            commandMenu.Add(commandItem);

            return commandMenu;
        }
        
        /// <summary>
        /// Gives each non-null item a CommandArgs collection and sets its DISPLAY_ITEM entry.
        /// Existing arguments are reused rather than replaced, so entries such as TEMPLATE_ARG
        /// survive. A null menu or display item leaves everything unchanged.
        /// </summary>
        protected static void SetCommandArgs(AUICommandItemList menu, AUIDisplayItem displayItem)
        {
            if (menu == null || displayItem == null)
                return;
            
            foreach (AUICommandItem item in menu)
            {
                if (item == null)
                    continue;

                // This fresh collection is used only when the item has none yet; otherwise the
                // item's own collection is updated in place.
                IExtendedParameters commandArgs = Bentley.Collections.ExtendedParameters.Create();
                
                if (item.CommandArgs != null)
                    commandArgs = item.CommandArgs;
                else
                    item.CommandArgs = commandArgs;

                // An existing DISPLAY_ITEM is overwritten through the indexer, and a missing one
                // is added.
                if (commandArgs.ContainsKey("DISPLAY_ITEM"))
                    commandArgs["DISPLAY_ITEM"] = displayItem;
                else
                    commandArgs.Add("DISPLAY_ITEM", displayItem);
            }
        }

        /// <summary>
        /// Returns the toolbars that this extension provides.
        /// </summary>
        /// <param name="session">the current ECSession</param>
        /// <param name="extendedParameters">Should contain ECREPORT_PLUGINID_KEY=Bentley.EC.ReportingServices</param>
        public AUICommandItemList[] GetToolBars(ECSession session, IExtendedParameters extendedParameters)
        {
            // Returns null for null parameters, a missing key, a non-string value, or any value
            // other than the exact plugin name. On a match, it returns a one-element array that
            // holds the same toolbar list instance on every call.
            if (extendedParameters == null)
                return null;

            if (!extendedParameters.ContainsKey("ECREPORT_PLUGINID_KEY"))
                return null;

            string key = extendedParameters["ECREPORT_PLUGINID_KEY"] as string;
            if (string.IsNullOrEmpty(key) || key != "Bentley.EC.ReportingServices")
                return null;

            return new AUICommandItemList[] { m_toolbarCommandItems };
        }
    }
}
