/*
 * Shows one EC query as a paged grid report with save, refresh and export buttons. The query is
 * wrapped in a content group and loaded over the data connection. An observer binds the results to
 * the grid, and a controller over that observer handles export. All three buttons share one click
 * handler that sends each action to the observer or controller. The report server's settings
 * decide at construction whether the grid is read-only and which buttons are enabled.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using Bentley.Collections;
using Bentley.Collections.Generic;
using Bentley.EC.Controls;
using Bentley.EC.Controls.Actions;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Controller;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.View;
using Bentley.EC.ReportingServices;
using Bentley.ECSystem;
using Bentley.ECSystem.Persistence;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Reporting.Grid
{
	public class GridReport : UserControl
	{

	#region members

		private ContentModelObserver m_observer;
		private ContentModelController m_controller;

	#endregion


	#region construction

		/// <summary>
		/// dataConnection supplies the query results, while reportsConnection is used only to load
		/// the three toolbar icons.
		/// </summary>
		public GridReport ( RepositoryConnection dataConnection, RepositoryConnection reportsConnection
						  , ECQuery query
						  )
		{
			InitializeComponent();

		// view-model

			ContentGroup contentGroup = new ContentGroup();
				contentGroup.Queries = new List<ECQuery>();
				contentGroup.Queries.Add(query);
		
			ContentModelAdapter modelAdapter =
				new PersistenceServiceContentModelAdapter(contentGroup, dataConnection, -1);
				ContentModelObserverGrid gridObserver = ContentModelObserverGrid.Observe(modelAdapter, m_grid);
				m_observer = gridObserver;
			// The controller is built over the same observer that feeds m_grid, so export works on
			// the content that is displayed.
			m_controller = ContentModelControllerGrid.Control(gridObserver, false);
			m_observer.DisableExportFunctionality = Bentley.EC.ReportingServices.ECReportServer.Instance.DisableExport;
		
		// toolstrip

			m_toolStripRefreshButton.Image =
				ImageServiceFactory.GetService().GetImage(reportsConnection, new ImageKey("ECLiteralImage","Refresh", new Size(16, 16)), null).Image;
			m_toolStripRefreshButton.DisplayStyle = ToolStripItemDisplayStyle.Image;
			m_toolStripRefreshButton.ToolTipText = LocalizedStrings.Refresh;
		
			m_toolStripSaveButton.Image =
				ImageServiceFactory.GetService().GetImage(reportsConnection, new ImageKey("ECLiteralImage","Save", new Size(16, 16)), null).Image;
			m_toolStripSaveButton.DisplayStyle = ToolStripItemDisplayStyle.Image;
			m_toolStripSaveButton.ToolTipText = LocalizedStrings.Save;

			m_toolStripExportButton.Image =
				ImageServiceFactory.GetService().GetImage(reportsConnection, new ImageKey("ECLiteralImage","Export", new Size(16, 16)), null).Image;
			m_toolStripExportButton.DisplayStyle = ToolStripItemDisplayStyle.Image;
			m_toolStripExportButton.ToolTipText = LocalizedStrings.Export;
		
			m_grid.Grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells;
		    // This key is checked first, so it wins over DisableExport: with both set, the grid is
		    // read-only, Save is disabled and Export stays enabled. With neither set, the grid
		    // keeps its default editability and both buttons are enabled.
		    if (ECReportServer.Instance.Connection.ExtendedData.ContainsKey("READ_ONLY_ALLOW_EXPORT"))
		    {
		        m_grid.Grid.ReadOnly = true;
		        m_toolStripSaveButton.Enabled = false;
		        m_toolStripExportButton.Enabled = true;
		    }
		    else if(Bentley.EC.ReportingServices.ECReportServer.Instance.DisableExport)
		    {
		        m_grid.Grid.ReadOnly = true;
		        m_toolStripSaveButton.Enabled = false;
		        m_toolStripExportButton.Enabled = false;
		    }
		    else
		    {
		        m_toolStripSaveButton.Enabled = true;
		        m_toolStripExportButton.Enabled = true;
		    }
		}

        public bool IsDataPresent()
        {
            // Prefers the observer's loaded pageable container. Otherwise it builds a fresh model
            // only to read its count and disposes it at once.
            if (null != m_observer && null != m_observer.PageableContainer)
            {
                return 0 < m_observer.PageableContainer.Count;
            }
            else
            {
                var container = m_observer.ModelAdapter.GetModel();
                if (null != container)
                {
                    int count = container.Count;
                    container.Dispose();
                    container = null;
                    return 0 < count;
                }
            }
            return false;
        }
	#endregion

	#region events

		private void m_toolStripButton_Click(object sender, EventArgs e)
		{
			if (null == m_observer)
				return;

			ToolStripButton button = sender as ToolStripButton;
			if (null == button)
				return;

			// Dispatch matches the Name strings set in InitializeComponent, so renaming a button
			// there silently drops its action. Save commits only when a container is loaded and
			// writable; otherwise the click has no effect.
			if ("m_toolStripSaveButton" == button.Name && null != m_observer.PageableContainer && false == m_observer.PageableContainer.IsReadOnly)
			{
				m_observer.CommitChangeSet();
				return;
			}

			if ("m_toolStripRefreshButton" == button.Name)
			{
				m_observer.ReloadModel();
				return;
			}

			if ("m_toolStripExportButton" == button.Name && null != m_controller)
			{
				m_controller.ExportContent();
				return;
			}
		}

	#endregion

	#region IDisposable

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}

			// The observer is nulled after disposal, so the click handler's null check ignores any
			// later clicks.
			if (null != m_observer)
			{
				m_observer.Dispose();
				m_observer = null;
			}
		
			base.Dispose(disposing);
		}

	#endregion

	#region generic code

		/// <summary>
		/// All three buttons are wired to one handler. The grid sits below the 25-pixel toolbar and
		/// is anchored on all sides, so it resizes with the control.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(GridReport));
			this.m_toolStripExportButton = new System.Windows.Forms.ToolStripButton();
			this.m_toolStrip = new System.Windows.Forms.ToolStrip();
			this.m_toolStripSaveButton = new System.Windows.Forms.ToolStripButton();
			this.m_toolStripRefreshButton = new System.Windows.Forms.ToolStripButton();
			this.m_grid = new Bentley.EC.Controls.ECGridControl();
			this.m_toolStrip.SuspendLayout();
			this.SuspendLayout();
			// 
			// m_toolStripExportButton
			// 
			this.m_toolStripExportButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.m_toolStripExportButton.Name = "m_toolStripExportButton";
			this.m_toolStripExportButton.Size = new System.Drawing.Size(23, 22);
			this.m_toolStripExportButton.Click += new System.EventHandler(this.m_toolStripButton_Click);
			// 
			// m_toolStrip
			// 
			this.m_toolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
			this.m_toolStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.m_toolStripSaveButton,
            this.m_toolStripRefreshButton,
            this.m_toolStripExportButton});
			this.m_toolStrip.Location = new System.Drawing.Point(0, 0);
			this.m_toolStrip.Name = "m_toolStrip";
			this.m_toolStrip.Size = new System.Drawing.Size(1066, 25);
			this.m_toolStrip.TabIndex = 2;
			this.m_toolStrip.Text = "toolStrip1";
			// 
			// m_toolStripSaveButton
			// 
			this.m_toolStripSaveButton.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.m_toolStripSaveButton.Name = "m_toolStripSaveButton";
			this.m_toolStripSaveButton.Size = new System.Drawing.Size(23, 22);
			this.m_toolStripSaveButton.Click += new System.EventHandler(this.m_toolStripButton_Click);
			// 
			// m_toolStripRefreshButton
			// 
			this.m_toolStripRefreshButton.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.m_toolStripRefreshButton.Name = "m_toolStripRefreshButton";
			this.m_toolStripRefreshButton.Size = new System.Drawing.Size(23, 22);
			this.m_toolStripRefreshButton.Click += new System.EventHandler(this.m_toolStripButton_Click);
			// 
			// m_grid
			// 
			this.m_grid.AllowDrop = true;
			this.m_grid.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right));
			this.m_grid.FilterImage = ((System.Drawing.Image)(resources.GetObject("m_grid.FilterImage")));
			this.m_grid.FilterVisible = false;
			this.m_grid.Location = new System.Drawing.Point(0, 29);
			this.m_grid.Margin = new System.Windows.Forms.Padding(4);
			this.m_grid.ModifiedImage = ((System.Drawing.Image)(resources.GetObject("m_grid.ModifiedImage")));
			this.m_grid.Name = "m_grid";
			this.m_grid.PagingControlVisible = true;
			this.m_grid.ShowFilterImage = true;
			this.m_grid.ShowModifiedImage = true;
			this.m_grid.ShowRowNumbers = false;
			this.m_grid.ShowSyntaxGuidanceMenuForFilters = true;
			this.m_grid.Size = new System.Drawing.Size(1066, 560);
			this.m_grid.SyntaxGuidanceMenuRequestHandler = null;
			this.m_grid.TabIndex = 1;
			this.m_grid.TableModel = null;
			// 
			// GridReport
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.Controls.Add(this.m_toolStrip);
			this.Controls.Add(this.m_grid);
			this.Name = "GridReport";
			this.Size = new System.Drawing.Size(1066, 589);
			this.m_toolStrip.ResumeLayout(false);
			this.m_toolStrip.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private IContainer components;
		private ToolStripButton m_toolStripExportButton;
		private ToolStrip m_toolStrip;
		private ToolStripButton m_toolStripSaveButton;
		private ToolStripButton m_toolStripRefreshButton;
		private ECGridControl m_grid;

	#endregion
	}
}
