/*
 * Shows resource utilization from a simulation in a grid. StartMonitoring hands the game to a
 * ResourceReporter. UpdateReport takes the reporter's latest table, sorts it by busy share with
 * the highest first, and binds it to the grid, disabling the grid when there is no table.
 * StopMonitoring ends monitoring and refreshes once so the final figures stay visible, and Reset
 * clears and disables the grid.
 */
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

using PNMLTokenGame;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Summary description for reportTabResources.
	/// </summary>
	public class reportTabResources : UserControl, IReporter
	{
		private System.ComponentModel.Container components;
		private BaseControls.UserControls.DataGridWithSaving dgReportOnResources;

		private DataTable _latestReportOnResources;
		private readonly ResourceReporter _resourceReporter = new ResourceReporter();

		/// <summary>
		/// Kept only to pass on to the reporter; nothing else here reads it.
		/// </summary>
		private PNMLGame _game = null;

		public reportTabResources()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}

        #region IReporter

        public string ReportName
        {
            get { return this.Text; }
        }

        public void UpdateReport ()
		{
          _latestReportOnResources = this._resourceReporter.ResultTable;

            if (_latestReportOnResources == null)
            {
                dgReportOnResources.DataSource = null;
                dgReportOnResources.Enabled = false;
                return;
            }
            
            // The sort string must name a column of the table, so the reporter's table has to keep
            // a column called exactly "% busy".
            _latestReportOnResources.DefaultView.Sort = "% busy DESC";
            
            dgReportOnResources.Enabled = true;
            
            dgReportOnResources.SuspendLayout();
            
            // -- void redisplays on the same table:
            this.dgReportOnResources.DataSource = _latestReportOnResources;
            dgReportOnResources.ResumeLayout();

            // Disables the grid again if the binding left it without a data source.
            if (dgReportOnResources.DataSource == null) dgReportOnResources.Enabled = false;
		}

        public void StartMonitoring(PNMLGame game)
		{
			this._game = game;
            _resourceReporter.StartMonitoring(_game);
		}

        public void StopMonitoring()
        {
            _resourceReporter.StopMonitoring();
			this.UpdateReport();
		}
        
        public void Reset()
        {
			this.dgReportOnResources.DataSource = null;
			this.dgReportOnResources.Enabled = false;
		}
#endregion

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
            this.dgReportOnResources = new BaseControls.UserControls.DataGridWithSaving();
            this.SuspendLayout();
            // 
            // dgReportOnResources
            // 
            this.dgReportOnResources.CausesValidation = false;
            this.dgReportOnResources.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgReportOnResources.Location = new System.Drawing.Point(0, 0);
            this.dgReportOnResources.Name = "dgReportOnResources";
            this.dgReportOnResources.Size = new System.Drawing.Size(672, 488);
            this.dgReportOnResources.TabIndex = 10;
            // 
            // reportTabResources
            // 
            this.Controls.Add(this.dgReportOnResources);
            this.Text = "Resource utilization";
            this.Name = "reportTabResources";
            this.Size = new System.Drawing.Size(672, 488);
            this.ResumeLayout(false);

		}
		#endregion

	}
}
