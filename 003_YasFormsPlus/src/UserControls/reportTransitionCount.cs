/*
 * Shows the result table of a TransitionsFiredReporter in a grid. StartMonitoring passes the game
 * to the reporter, and UpdateReport binds the reporter's current table unsorted, disabling the
 * grid when there is none. StopMonitoring ends monitoring and then refreshes once, so the last
 * table stays on screen; Reset clears and disables the grid.
 */
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

using PNMLTokenGame;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Report control showing how often each transition fired.
	/// </summary>
	public class reportTransitionCount : UserControl, IReporter
	{
		private System.ComponentModel.Container components;
		private BaseControls.UserControls.DataGridWithSaving dg;

		/// <summary>
		/// Holds the table last taken from the reporter; each update replaces it, with null as
		/// well.
		/// </summary>
		private DataTable _latestTable;
		private readonly TransitionsFiredReporter _reporter = new TransitionsFiredReporter();

		private PNMLGame _game = null;

		public reportTransitionCount()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}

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

		private void InitializeComponent()
		{
            this.Name = "reportTransitionCount";
            this.Size = new System.Drawing.Size(440, 368);
            this.components = new System.ComponentModel.Container();
            this.dg = new BaseControls.UserControls.DataGridWithSaving();
            this.SuspendLayout();
            // 
            // dgReportOnResources
            // 
            this.dg.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dg.Location = new System.Drawing.Point(0, 0);
            this.dg.Name = "dgReportOnResources";
            this.dg.Size = new System.Drawing.Size(672, 488);
            this.dg.TabIndex = 10;
            // 
            // reportTabResources
            // 
            this.Controls.Add(this.dg);
            this.Text = "Transition Count";
            this.Name = "reportTabResources";
            this.Size = new System.Drawing.Size(672, 488);
            this.ResumeLayout(false);

		}

        #region IReporter

        public string ReportName
        {
            get { return this.Text; }
        }

        public void UpdateReport ()
		{
          _latestTable = this._reporter.ResultTable;

            if (_latestTable == null)
            {
                dg.DataSource = null;
                dg.Enabled = false;
                return;
            }
            
            dg.Enabled = true;
            
            // Layout is suspended while the data source changes, so the grid lays itself out once
            // on resume.
            dg.SuspendLayout();
            
            // -- void redisplays on the same table:
            this.dg.DataSource = _latestTable;
            dg.ResumeLayout();

            if (dg.DataSource == null) dg.Enabled = false;
		}

        public void StartMonitoring(PNMLGame game)
		{
			this._game = game;
            _reporter.StartMonitoring(_game);
		}

        public void StopMonitoring()
        {
            _reporter.StopMonitoring();
			this.UpdateReport();
		}
        
        public void Reset()
        {
			this.dg.DataSource = null;
			this.dg.Enabled = false;
		}
#endregion
    }
}
