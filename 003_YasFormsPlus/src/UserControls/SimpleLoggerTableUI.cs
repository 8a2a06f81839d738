using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using PNMLTokenGame;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Report control showing the simple table log of a simulation.
	/// </summary>
	public class SimpleLoggerTableUI : System.Windows.Forms.UserControl, IReporter
	{
		private System.ComponentModel.Container components;
		private BaseControls.UserControls.DataGridWithSaving dgLog;
		/// <summary>
		/// The logger keeps collecting for the whole life of this control; only its result table is
		/// bound to the grid on each update.
		/// </summary>
		private readonly SimpleTableLogger reporter = new SimpleTableLogger();

		public SimpleLoggerTableUI()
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
		
		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.dgLog = new BaseControls.UserControls.DataGridWithSaving();
            this.SuspendLayout();
            // 
            // dgLog
            // 
            this.dgLog.DataSource = null;
            this.dgLog.Dock = DockStyle.Fill;
            this.dgLog.Location = new System.Drawing.Point(0, 0);
            this.dgLog.Name = "dgLog";
            this.dgLog.Size = new System.Drawing.Size(320, 232);
            this.dgLog.TabIndex = 0;
            // 
            // SimpleLoggerTableUI
            // 
            this.Controls.Add(this.dgLog);
            this.Text = "Simple Logger";
            this.Name = "SimpleLoggerTableUI";
            this.Size = new System.Drawing.Size(320, 232);
            this.ResumeLayout(false);

		}
		#endregion

        #region IReporter Members

        public string ReportName
        {
            get { return this.Text; }
        }

        /// <summary>
        /// Does nothing, so the grid keeps showing the last bound table until the next update.
        /// </summary>
        public void Reset()
        {
        }

        /// <summary>
        /// Monitoring is handed straight to the logger, so this control holds no reference to the
        /// game.
        /// </summary>
        public void StartMonitoring(PNMLGame game)
        {
            reporter.StartMonitoring(game);
        }

        public void StopMonitoring()
        {
            reporter.StopMonitoring();
        }

        /// <summary>
        /// Rebinding to the logger's current table is the only way new log rows reach the grid.
        /// </summary>
        public void UpdateReport()
        {
            dgLog.DataSource = reporter.ResultTable;
        }

        #endregion
    }
}
