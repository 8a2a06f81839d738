using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using PNMLTokenGame;



namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Report control wrapping the older run reporter.
	/// </summary>
	public class RunReporterWrapper : System.Windows.Forms.UserControl, IReporter 
	{
		private System.ComponentModel.Container components;
		/// <summary>
		/// The wrapped reporter has no separate stop, so it is stopped by starting it with a null
		/// game.
		/// </summary>
		private RunReporter runrep;

		public RunReporterWrapper()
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
            this.runrep = new RunReporter();
            this.SuspendLayout();
            // 
            // runrep
            // 
            this.runrep.Dock = System.Windows.Forms.DockStyle.Fill;
            this.runrep.Location = new System.Drawing.Point(0, 0);
            this.runrep.Name = "runrep";
            this.runrep.Size = new System.Drawing.Size(440, 336);
            this.runrep.TabIndex = 0;
            // 
            // RunReporterWrapper
            // 
            this.Controls.Add(this.runrep);
            this.Text = "Old Reporting";
            this.Name = "RunReporterWrapper";
            this.Size = new System.Drawing.Size(440, 336);
            this.ResumeLayout(false);

		}
		#endregion

        #region IReporter

        public void StartMonitoring(PNMLGame game)
        {
            runrep.StartMonitoring(game);
        }


        public string ReportName
        {
            get { return this.Text; }
        }

        /// <summary>
        /// Does nothing; clearing happens in StopMonitoring.
        /// </summary>
        public void Reset()
        {
        }

        public void StopMonitoring()
        {
            // Starting with null leaves the old reporter with no game attached, which clears its
            // state.
            runrep.StartMonitoring(null); // -- just to do the cleaning
        }

        /// <summary>
        /// The old reporter renders its own output, so nothing is bound here.
        /// </summary>
        public void UpdateReport()
        {
            runrep.Report();
        }

        #endregion
    }
}
