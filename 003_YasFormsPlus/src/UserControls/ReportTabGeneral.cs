using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using PNMLUtilities;
using PNMLTokenGame;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Summary description for reportTabGeneral.
	/// </summary>
	public class reportTabGeneral : System.Windows.Forms.UserControl, IReporter
	{
		private YasFormsPlus.UserControls.CurrentSimulationCounts ucCurrentSimulationCounts;
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.GroupBox gbWarningNoReport;
		private System.Windows.Forms.Label lbWarningNoReport;

		private PNMLGame _game;						// the game that is being reported
		private PNMLNrCompletedCasesReporter    _completedCasesReporter;
		private PNMLNrGeneratedCasesReporter    _generatedCasesReporter;

		public reportTabGeneral()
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
			this.ucCurrentSimulationCounts = new YasFormsPlus.UserControls.CurrentSimulationCounts();
			this.gbWarningNoReport = new System.Windows.Forms.GroupBox();
			this.lbWarningNoReport = new System.Windows.Forms.Label();
			this.lbWarningNoReport.TextChanged += new System.EventHandler(this.lbWarningNoReportTextChanged);
			this.gbWarningNoReport.SuspendLayout();
			this.SuspendLayout();
			// 
			// ucCurrentSimulationCounts
			// 
			this.ucCurrentSimulationCounts.Location = new System.Drawing.Point(8, 8);
			this.ucCurrentSimulationCounts.Name = "ucCurrentSimulationCounts";
			this.ucCurrentSimulationCounts.Size = new System.Drawing.Size(280, 40);
			this.ucCurrentSimulationCounts.TabIndex = 0;
			// 
			// gbWarningNoReport
			// 
			this.gbWarningNoReport.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.gbWarningNoReport.Controls.Add(this.lbWarningNoReport);
			this.gbWarningNoReport.Location = new System.Drawing.Point(8, 60);
			this.gbWarningNoReport.Name = "gbWarningNoReport";
			this.gbWarningNoReport.Size = new System.Drawing.Size(280, 96);
			this.gbWarningNoReport.TabIndex = 14;
			this.gbWarningNoReport.TabStop = false;
			this.gbWarningNoReport.Text = "notice";
			// 
			// lbWarningNoReport
			// 
			this.lbWarningNoReport.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.lbWarningNoReport.BackColor = System.Drawing.SystemColors.ControlLightLight;
			this.lbWarningNoReport.Location = new System.Drawing.Point(16, 16);
			this.lbWarningNoReport.Name = "lbWarningNoReport";
			this.lbWarningNoReport.Size = new System.Drawing.Size(248, 64);
			this.lbWarningNoReport.TabIndex = 1;
			// 
			// reportTabGeneral
			// 
			this.Controls.Add(this.gbWarningNoReport);
			this.Controls.Add(this.ucCurrentSimulationCounts);
			this.Text = "General";
			this.Name = "reportTabGeneral";
			this.Size = new System.Drawing.Size(584, 280);
			this.gbWarningNoReport.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// establish connections for model-change notification
		/// </summary>
		#region register this object to reflect changes

		private void advanceTime(double now)
		{
			// Setting Value notifies the observer that CurrentSimulationCounts registered, and
			// that observer rewrites the time label.
			ucCurrentSimulationCounts.CurrentTime.Value = now;
		}
		#endregion

		//======================================================================
		#region implement IReporter
		//======================================================================
		
		public string ReportName { get { return this.Text; } }

		/// <summary>
		/// initiate the updates that occur after a simulation ends at certain time <i>t</i>
		/// </summary>
		public void StartMonitoring(PNMLGame game)
		{
			// Detach from the previously monitored game first, so advanceTime is not driven by two
			// games at once. A fresh delegate removes the earlier one because delegates compare
			// equal by target and method.
			if (_game != null)
				_game.TimeAdvanced -= new PNMLGame.TimeAdvancedEventHandler(advanceTime);

			// start monitoring the given game as instantiation of this instance of model-part
			_game = game;

			game.TimeAdvanced += new PNMLGame.TimeAdvancedEventHandler(advanceTime);
			// Both reporters call updateCaseCounters, which reads both counts, so a change in
			// either refreshes both numbers in the panel.
			_completedCasesReporter = new PNMLNrCompletedCasesReporter(
				game, 
				new ObserverDelegate(updateCaseCounters)
				);
			_generatedCasesReporter = new PNMLNrGeneratedCasesReporter(
				game,
				new ObserverDelegate(updateCaseCounters)
				);
		}

		public void StopMonitoring()
		{
			if (_game == null)
				return;

			_game.TimeAdvanced -= new PNMLGame.TimeAdvancedEventHandler(advanceTime);
			_game = null;
		}

		public void UpdateReport()
		{
		}

		/// <summary>
		/// No further data collection for last simulation, prepare to enter data from next simulation
		/// </summary>
		public void Reset()
		{
			// The counters are cleared also while a game is monitored.
			ucCurrentSimulationCounts.CurrentNrCasesCompleted.Value = 0;
			ucCurrentSimulationCounts.CurrentNrCasesGenerated.Value = 0;
			ucCurrentSimulationCounts.CurrentTime.Value = 0;
		}
		#endregion

		/// <summary>
		/// update the text fields with the values of corresponding counts
		/// </summary>

		private void updateCaseCounters()
		{
			ucCurrentSimulationCounts.CurrentNrCasesGenerated.Value = _generatedCasesReporter.Count;
			ucCurrentSimulationCounts.CurrentNrCasesCompleted.Value = _completedCasesReporter.Count;
		}
		
		public void GiveWarning(string warning)
		{
			lbWarningNoReport.Text = warning;
			updateWarningVisibility();
		}

		private void updateWarningVisibility()
		{
			// An empty text hides both the group box and the label, so GiveWarning("") removes the
			// notice.
			bool v = lbWarningNoReport.Text != "";
			gbWarningNoReport.Visible = v; 
			lbWarningNoReport.Visible = v;
		}

		/// <summary>
		/// This also covers text assigned to the label directly rather than through GiveWarning.
		/// </summary>
		private void lbWarningNoReportTextChanged(object sender, System.EventArgs e)
		{
			updateWarningVisibility();
		}
	}
}
