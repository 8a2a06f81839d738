using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using BaseControls;
using BaseControls.UserControls;
using PNMLTokenGame;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Tabbed container that drives a set of simulation report controls.
	/// </summary>
	public class RunReporterTabbed : TilingTabControl, IReporter
	{
		private System.ComponentModel.Container components;
		/// <summary>
		/// Only added controls that implement IReporter are kept here and driven by the report
		/// calls.
		/// </summary>
		private readonly ArrayList _reportercontrols = new ArrayList();

		public RunReporterTabbed()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// The default constructor always starts with a general report tab.
			this.Add(new reportTabGeneral());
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
            this.SuspendLayout();
            // 
            // RunReporterTabbed
            // 
            this.Text = "Simulation Report";
            this.Name = "RunReporterTabbed";
            this.Size = new System.Drawing.Size(592, 416);
            this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// All controls become tabs, but only reporters are tracked.
		/// </summary>
		public override void Add (Control control)
		{
			base.Add (control);
			if (control is IReporter) _reportercontrols.Add(control);
		}

		public RunReporterTabbed(Control[] controls)
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			foreach (Control t in controls)
			{
				this.Add(t);
			}
		}

        #region IReporter

        public string ReportName
        {
            get { return this.Text; }
        }


        /// <summary>
        /// Every reporter is stopped and reset before any is started, so no run mixes with earlier
        /// results. A null game leaves all reporters idle.
        /// </summary>
        public void StartMonitoring(PNMLGame game)
        {
            foreach (IReporter rep in _reportercontrols)
            {
                // Stop is called even when a reporter was never started, so each StopMonitoring
                // must cope with that.
                rep.StopMonitoring();
                rep.Reset();
            }
            
            emptyReports();
            
            if (game == null)
                return;

            foreach (IReporter rep in _reportercontrols)
            {
                rep.StartMonitoring(game);
            }
            this.SelectedIndex = 0;

		}

        public void StopMonitoring()
        {
            foreach (IReporter rep in _reportercontrols)
            {
                rep.StopMonitoring();
            }
        }

        public void UpdateReport()
        {
            generateGameReports();
        }

        public bool CanReport
        {
            get { return true; }
        }

        public void Reset()
        {
            foreach (IReporter rep in _reportercontrols)
            {
                rep.Reset();
            }
        }

        #endregion

        #region private methods

        /// <summary>
        /// Shows a message box only when no report can be shown for the present model.
        /// </summary>
        private bool emptyReports()
		{
          if (!CanReport)
			{
				MessageBox.Show(
					"No simulation report can be shown for the present model.");
				return false;
			}

            return true;
        }

		/// <summary>
		/// A failing reporter stops the loop, so later reporters are not refreshed; the failure
		/// shows only as a false result.
		/// </summary>
		private bool generateGameReports()
		{
            if (!emptyReports()) return false;

            bool result = true;
            
            try
            {
                foreach (IReporter rep in _reportercontrols)
                {
                    rep.UpdateReport();
                }
			}
			catch (Exception)
			{
				result = false;
			}

			return result;
		}

        #endregion
    }
}
