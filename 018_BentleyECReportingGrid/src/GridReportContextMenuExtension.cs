/*
 * Adds an Export entry to the right-click menu of report nodes and carries out that export to an
 * Excel workbook or a CSV file. GridReportContextMenuExtension builds the menu only for report
 * nodes whose report lists a GridReportTemplate among its supported templates, and it stores the
 * clicked display item in each command's arguments under DISPLAY_ITEM.
 * GridReportContextMenuExecutorExtension later reads that node back and re-resolves the report. It
 * then asks for a target file and runs the report query into a pageable container. Rows are
 * written to CSV in one pass, or to Excel in batches of 1000.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Windows.Forms;

using Bentley.ECSystem;
using Bentley.EC.AbstractUI;

using Bentley.EC.Presentation;
using Bentley.EC.Presentation.Content;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Instance.Support;
using Bentley.ECObjects.Schema;
using Bentley.UI.Controls.WinForms;
using Bentley.EC.Presentation.Navigation;
using Bentley.Collections;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.ReportingServices;
using Bentley.EC.ReportingServices.UI;
using Bentley.ECObjects.Standards;
using Bentley.EC.Presentation.Queries;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Queries;
using Bentley.EC.Controls;
using Bentley.ECObjects.Instance.Extended;
using System.IO;
using Bentley.General.Excel;
using Bentley.Exceptions;

namespace Bentley.EC.Reporting.Grid
{
    /// <summary>
    /// Supplies the context-menu command list to the command manager; the executor class below
    /// handles the command it offers.
    /// </summary>
    internal class GridReportContextMenuExtension : IAUICommandManagerExtension
    {
        internal const string ExportCommand = "Export";
        internal const string DisplayItemKey = "DISPLAY_ITEM";
        private const string EC_REPORT_CLASSNAME = "REPORT"; 
        private const string TYPESYSTEM = "Bentley.EC.ReportingServices.UI.TypeSystem";
        private const string EXTENDEDDATAOBJECTKEY = "ECInstanceObject";
        
        /// <summary>
        /// Created once and reused on every request, so the same command object is handed out each
        /// time the menu is built.
        /// </summary>
        AUICommandItem m_contextMenuExportCommand = null;

        private AUICommandItemList GetContextMenuCommandItems()
        {
            if (m_contextMenuExportCommand == null)
            {
                m_contextMenuExportCommand = new AUICommandItem(ExportCommand, LocalizedStrings.ExportCommandLabel, "/ECReporting/Reporting_Grid/Resources/Images/Export.16.bmp");
            }

            // A new list is built on each call, but it always holds the one cached command.
            AUICommandItemList menu = new AUICommandItemList("GridReportExtendedMenu", "GridReportExtendedMenu");
            menu.Add(m_contextMenuExportCommand);

            return menu;
        }

        public AUICommandItemList GetCommandItems(ECSession session, AUIDisplayItem displayItem, Bentley.Collections.IExtendedParameters context)
        {
            // No menu is offered when there is no report server or when the server has export
            // turned off.
            if (ECReportServer.Instance == null || ECReportServer.Instance.DisableExport)
                return null;

            if (displayItem == null || displayItem.Key == null || displayItem.ExtendedData == null)
                return null;

            // Only display items from the reporting type system that carry the instance object in
            // their extended data can be reports handled here.
            if (displayItem.Key.TypeSystem != TYPESYSTEM)
                return null;

            if (!displayItem.ExtendedData.ContainsKey(EXTENDEDDATAOBJECTKEY))
                return null;

            AUICommandItemList menu = null;

            string className = displayItem.Key.ClassName;

            // Only the REPORT class gets a menu; every other class name falls through to the
            // default and returns null.
            switch (className)
            {
                case EC_REPORT_CLASSNAME:
                    {
                        //Get IECReport Object and it's query and check to see if it can have the grid view in its' supported templates
                        IECReport reportObj = ECReportNavigationProvider.GetReportObjectFromNavNode(displayItem as NavNode);
                        if (reportObj == null)
                            return null;

                        bool isSupportedTemplate = false;

                        // One grid template anywhere in the supported list is enough; the loop
                        // stops at the first match.
                        foreach (IECReportTemplate template in reportObj.SupportedTemplates)
                        {
                            if (template is GridReportTemplate)
                            {
                                isSupportedTemplate = true;
                                break;
                            }
                        }
                        
                        if (!isSupportedTemplate)
                            return null;

                        menu = this.GetContextMenuCommandItems(); 
                        break;
                    }
                default:
                    {
                        return null;
                    }
            }

            // Ties the shared command item to this display item so the executor can find the node
            // when the command runs.
            SetCommandArgs(menu, displayItem);
            return menu;
        }


        /// <summary>
        /// Stores the display item under DISPLAY_ITEM in every non-null command's arguments,
        /// creating the argument set if needed. An existing entry is replaced rather than added
        /// again, because the cached command keeps its arguments from the previous menu request.
        /// </summary>
        protected static void SetCommandArgs(AUICommandItemList menu, AUIDisplayItem displayItem)
        {
            if (menu == null || displayItem == null)
                return;

            foreach (AUICommandItem item in menu)
            {
                if (item == null)
                    continue;

                if (item.CommandArgs == null)
                    item.CommandArgs = ExtendedParameters.Create();

                if (item.CommandArgs.ContainsKey(DisplayItemKey))
                {
                    item.CommandArgs[DisplayItemKey] = displayItem;
                }
                else
                {
                    item.CommandArgs.Add(DisplayItemKey, displayItem);
                }
            }
        }
    }

    /// <summary>
    /// Runs the Export command from the item stored by the menu extension and returns whether the
    /// command was handled.
    /// </summary>
    internal class GridReportContextMenuExecutorExtension : IAUICommandConnectionlessExecutorExtension
    {
        public bool ExecuteCommand(string commandId, Bentley.Collections.IExtendedParameters parameters)
        {
            // The overload without a connection passes null; the export itself always runs on the
            // report server's connection.
            return (this.ExecuteCommand(null, commandId, parameters));
        }

        public bool ExecuteCommand(RepositoryConnection connection, string commandID, Bentley.Collections.IExtendedParameters parameters)
        {
            // Any other command ID, missing arguments, or a DISPLAY_ITEM that is not a NavNode
            // ends in a false return at the bottom.
            if (commandID == GridReportContextMenuExtension.ExportCommand && parameters != null)
            {
                NavNode node = null;

                if(parameters.ContainsKey(GridReportContextMenuExtension.DisplayItemKey))
                {
                    if((node= parameters[GridReportContextMenuExtension.DisplayItemKey] as NavNode)!=null)
                    {
                        IECReport reportObj = ECReportNavigationProvider.GetReportObjectFromNavNode(node);
                        // False here means the command was not carried out, because the node no
                        // longer resolves to a report.
                        if (reportObj == null)// can't export empty reports
                            return (false);

                        Bentley.EC.Persistence.Query.ECQuery query = reportObj.Query;
                        RepositoryConnection conn = Bentley.EC.ReportingServices.ECReportServer.Instance.Connection;
                        // True is returned even though nothing is exported, so the command counts
                        // as handled; the same holds when the user cancels the save dialog.
                        if (query == null || conn == null)
                            return (true);

                        SaveFileDialog tsd = new SaveFileDialog();
                        // Five filter pairs in the form label|pattern. The chosen extension later
                        // decides whether CSV or an Excel format is written.
                        tsd.Filter = LocalizedStrings.ExcelWorkbook + "|*.xlsx|" +
                                     LocalizedStrings.Excel2003Workbook + "|*.xls|" +
                                     LocalizedStrings.ExcelBinaryWorkbook + "|*.xlsb|" +
                                     LocalizedStrings.ExcelMacroWorkbook + "|*.xlsm|" +
                                     LocalizedStrings.ExcelCSV + "|*.csv";

                        if (DialogResult.OK == tsd.ShowDialog())
                        {
                            bool noData = false;

                            try
                            {
                                WaitForm.ShowForm(LocalizedStrings.Export, LocalizedStrings.ExportWaitMessage);

                                ContentServicePageableContainer resultsContainer = GetQueryResults(query, conn);
                                // A null container, which GetQueryResults returns after a failed
                                // query, is treated the same as a query with zero rows.
                                if (resultsContainer == null || 0 >= resultsContainer.Count)
                                {
                                    WaitForm.CloseForm();

                                    // Records that the wait form was already closed before the
                                    // message box, so the finally block does not close it a second
                                    // time.
                                    noData = true;

                                    string messageText = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.NoReportData, reportObj.DisplayLabel);
                                    RightToLeftAwareMessageBox.Show(
                                        messageText, LocalizedStrings.NoReportDataCaption,
                                        MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                }
                                else
                                {
                                    // The container is disposed only after a successful call.
                                    // Errors inside ExportContent are handled there and do not
                                    // reach this point.
                                    ExportContent(resultsContainer, conn, tsd.FileName);

                                    resultsContainer.Dispose();
                                    resultsContainer = null;
                                }
                            }
                            finally
                            {
                                if (!noData)
                                    WaitForm.CloseForm();
                            }
                        }

                        return (true);
                    }
                }
            }

            return (false);
        }

        /// <summary>
        /// Wraps the report query in a one-query ContentGroup whose fields are generated from that
        /// query. Those fields become the export columns. The query results are then wrapped in a
        /// pageable container sized by the result count.
        /// </summary>
        private static ContentServicePageableContainer GetQueryResults(Bentley.EC.Persistence.Query.ECQuery query, RepositoryConnection connection)
        {
            ContentGroup grp = new ContentGroup();
            grp.Queries = new List<Bentley.EC.Persistence.Query.ECQuery>();
            grp.Queries.Add(query);
            
            //set fields
            grp.GenerateFieldsFromQuery();

            //set data / container
            ContentServicePageableContainer retContainer = null;
            
            try
            {
                Bentley.EC.Persistence.QueryResults result = PersistenceServiceFactory.GetService().ExecuteQuery(connection, query, -1, null);
                
                retContainer = new ContentServicePageableContainer(
                    connection,
                    result.Count,
                    -1,
                    result,
                    grp);
            }
            catch (Exception e)
            {
                // A failure is reported through the handling policy and null is returned, which
                // the caller shows as a no-data message.
                HandlingPolicy.Apply("ECReport Grid Export", e, HandlingPolicy.Names.LastChance);
            }

            return (retContainer);
        }

        /// <summary>
        /// Picks the output path from the file extension: CSV builds one DataTable of all rows, and
        /// every other extension goes through batched Excel writing.
        /// </summary>
        private static void ExportContent(ContentServicePageableContainer container, RepositoryConnection connection, string fileName)
        {
            try
            {
                object schemaContext = PersistenceServiceFactory.GetService().GetSchemaContext(connection);

                // The extension is trimmed and upper-cased, so "report.csv" and "REPORT.Csv" both
                // go to CSV.
                if (Path.GetExtension(fileName).Trim().ToUpperInvariant() == ".CSV")
                {
                    DataTable content = null;

                    // The end index is inclusive, so Count - 1 covers every row. For 250 rows the
                    // range is 0 to 249.
                    GetContentAsDataTable(ref content, container, schemaContext, 0, container.Count - 1);

                    Bentley.EC.Controls.ExportUtility.ExportToCSV(content, fileName);
                }
                else //export to an Excel spreadsheet
                {
                    // Writes 1000 rows per batch.
                    BatchExportToExcel(container, connection, fileName, 1000);
                }
            }catch(Exception ex)
            {
                HandlingPolicy.Apply("ECReport Grid Export", ex, HandlingPolicy.Names.LastChance);
            }
        }

        /// <summary>
        /// Appends rows from startIndex to endIndex (inclusive) to the table. The table and its
        /// columns are created only on the first call, so a caller that passes the same table back
        /// keeps the same columns. Columns follow the content group's field display infos.
        /// </summary>
        private static void GetContentAsDataTable(ref DataTable content, ContentServicePageableContainer container, object schemaContext, int startIndex, int endIndex)//end index is inclusive
        {
            if (content == null)
            {
                content = new DataTable();
                // The table is created with the current UI culture as its locale.
                content.Locale = CultureInfo.CurrentUICulture;

                ContentServicePageableContainer.AddColumnsByFieldInfo(content, container.ContentGroup.FieldDisplayInfos);
            }

            try
            {
                for (int i = startIndex; i <= endIndex; ++i)
                {
                    IECInstance instance = null;
                    // Indexes with no backing instance produce no row, so the table can hold fewer
                    // rows than the requested range.
                    container.TryGetBackedIECInstance(i, out instance);

                    if (instance != null)
                    {
                        DataRow dr = content.NewRow();

                        foreach (FieldDisplayInfo info in container.ContentGroup.FieldDisplayInfos)
                        {
                            //use label
                            if (info.IsInstanceLabelField)
                            {
                                // An instance-label field takes the instance's label instead of a
                                // property value.
                                dr[info.Name] = InstanceLabel.Get(instance);
                            }
                            else
                            {
                                //set property value in the same order as DataTable columns.
                                IECPropertyValue propertyValue = ECRelationshipUtility.GetRelatedPropertyValue(instance, info.PropertyAccessor, schemaContext);

                                object value;
                                // When the related value is missing or has no native value, the
                                // cell stays unset, that is DBNull.
                                if (propertyValue != null && propertyValue.TryGetNativeValue(out value))
                                {
                                    dr[info.Name] = value;
                                }
                            }
                        }

                        content.Rows.Add(dr);
                    }
                }
            }
            catch (Exception ex)
            {
                HandlingPolicy.Apply("ECReport Grid Export", ex, HandlingPolicy.Names.LastChance);

                // Any error empties the whole table, including rows added by earlier successful
                // iterations or calls, but the columns are kept.
                content.Clear();
            }
        }

        /// <summary>
        /// Writes the container to a new workbook in slices of batchSize rows. Each slice is loaded
        /// into the one reused DataTable and copied into a two-dimensional array. That array is
        /// assigned to one worksheet range directly below the previous slice. Row 1 holds the
        /// headers and is bolded after the last slice.
        /// </summary>
        private static void BatchExportToExcel(ContentServicePageableContainer container, RepositoryConnection connection, string fileName, int batchSize)
        {
            ExcelWorkbook excelWorkbook = null;
            ExcelWorksheet worksheet = null;
            DataTable content = null;

            try
            {
                // Delete file if it exists
                if (System.IO.File.Exists(fileName))
                    System.IO.File.Delete(fileName);

                string extension = Path.GetExtension(fileName);
                // Any extension other than .xls, .xlsb or .xlsm, including .xlsx, is saved as
                // XLSX.
                FileFormats format = FileFormats.XLSX;

                switch (extension.ToUpperInvariant())
                {
                    case ".XLS":
                        format = FileFormats.XLS;
                        break;
                    case ".XLSB":
                        format = FileFormats.XLSB;
                        break;
                    case ".XLSM":
                        format = FileFormats.XLSM;
                        break;
                }

                ExcelApplication.Start();

                // Create workbook and get worksheet
                excelWorkbook = ExcelWorkbook.Create(fileName, format);
                // Sheet indexes are 1-based, so this is the first sheet.
                worksheet = excelWorkbook.GetSheet(1); // 1-based

                object schemaContext = PersistenceServiceFactory.GetService().GetSchemaContext(connection);

                // first and last are an inclusive index range. With fewer rows than batchSize,
                // last is trimmed to the final row. For example, 300 rows give 0 to 299.
                int first = 0;
                int last = batchSize - 1;
                int count = container.Count;

                if (count < batchSize)
                {
                    last = count - 1;
                }

                // Counts worksheet rows already written, headers included, so each batch starts at
                // cellRow + 1.
                int cellRow = 0;

                //batches are inclusive... so last is always valid item in query... we could take last + 1 and last + batchsize but why... less work this way.
                while (count > 0 && 0 <= first && first <= last && last < container.Count)
                {
                    int cellRowEnd = cellRow + 1; //1-based

                    // Only the first batch starts at index 0, so headers are written once, in row
                    // 1.
                    bool headersNeeded = first == 0;

                    GetContentAsDataTable(ref content, container, schemaContext, first, last);

                    // One extra array row is reserved for the header line in the first batch.
                    // Using the table's real row count keeps the array matched to rows that were
                    // actually produced.
                    int rows = content.Rows.Count + ((headersNeeded) ? 1 : 0);
                    int columns = content.Columns.Count;

                    // Copy data into object array,
                    // in the form and order that Excel requires
                    object[,] objArray = new object[rows, columns];

                    // Copy headers first
                    if (headersNeeded)
                    {
                        for (int col = 0; col < content.Columns.Count; ++col)
                            objArray[0, col] = content.Columns[col].Caption; //the ECPropertyAccessor string Name of the column as origonally specified (ex "This.Something.SomethingElse.(Class.Property)" )
                    }

                    // Copy lines to an object array
                    for (int row = 0; row < content.Rows.Count; ++row)
                    {
                        int rowIndex = row;

                        if (headersNeeded)
                            ++rowIndex;

                        // Data columns can start at 0
                        for (int col = 0; col < content.Columns.Count; ++col)
                        {
                            // Every cell is written as text, so DBNull cells become empty strings.
                            objArray[rowIndex, col] = content.Rows[row][col].ToString();
                        }
                    }

                    // Determine the target cell range
                    ExcelCell topLeftCell = worksheet.GetCell(cellRowEnd, 1);

                    //we compute this ourselves because it seems that rows.Count is computed dynamically... so each loop iteration changes the bottomright range... by calcing it ourselves it's static... not dynamic.
                    cellRowEnd += content.Rows.Count - 1;

                    if (headersNeeded)
                        ++cellRowEnd;

                    // For 2500 rows the ranges are rows 1 to 1001 (header plus 1000), 1002 to
                    // 2001, and 2002 to 2501.
                    ExcelCell bottomRightCell = worksheet.GetCell(cellRowEnd, columns);

                    ExcelRange excelRange = worksheet.GetRange(topLeftCell.Address, bottomRightCell.Address);

                    // Write the data to worksheet from the array.
                    excelRange.SetValue(objArray);
                    objArray = null;

                    // The header row is counted once, so later batches start right after it.
                    if (headersNeeded)
                        ++cellRow;

                    cellRow += content.Rows.Count;

                    // For 2500 rows: after batch one, first=1000, last=1999, count=1500. After
                    // batch two, count=500, which is below batchSize, so last is trimmed to 2499.
                    // After batch three, count=-500, so the loop ends.
                    first += batchSize;
                    last += batchSize;
                    count -= batchSize;

                    if (count < batchSize)
                        last = container.Count - 1;

                    // Once first passes the trimmed last, it is pulled back to last so the range
                    // stays ordered; the count check then ends the loop.
                    if (last < first)
                        first = last;

                    // Removes this batch's rows while keeping the columns, so the next call
                    // appends only its own slice.
                    if (content != null)
                        content.Clear();
                }

                // Make bold 1st row
                worksheet.GetRow(1).Font.Bold = true;

                //resize columns
                worksheet.Columns.AutoFit();
            }
            catch (Exception ex)
            {
                HandlingPolicy.Apply(ex);
                RightToLeftAwareMessageBox.Show(ex.Message, LocalizedStrings.Export, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1, 0);
            }
            finally
            {
                // Excel is stopped only when a workbook was created, and only after it is closed.
                if (excelWorkbook != null)
                {
                    excelWorkbook.Close();
                    ExcelApplication.Stop();
                }

                if(content != null)
                {
                    content.Clear();
                    content.Dispose();
                    content = null;
                }
            }
        }
    }
}
