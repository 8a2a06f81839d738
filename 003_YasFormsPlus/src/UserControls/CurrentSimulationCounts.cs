/*
 * Shows three live figures of a simulation run: elapsed time, the number generated and the number
 * completed, each in a label inside its own group box. The constructor builds the controls first
 * and then registers one reflect method as an observer on each observable. Other code sets Value
 * through the three public properties, and the matching reflect method rewrites its label. All
 * three observables start at 0, which agrees with the labels' initial text "0".
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using PNMLUtilities;
using PNMLTokenGame;

namespace YasFormsPlus.UserControls
{
	public class CurrentSimulationCounts : System.Windows.Forms.UserControl
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Label lbNow;
		private System.Windows.Forms.Label lbNrCasesGenerated;
		private System.Windows.Forms.Label lbNrCasesCompleted;
		private System.Windows.Forms.GroupBox gbTime;
		private System.Windows.Forms.GroupBox gbGenerated;
		private System.Windows.Forms.GroupBox gbCompleted;

		#region constructor and destructor etc.
		public CurrentSimulationCounts()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
			// This must follow InitializeComponent, because the observers it registers write to
			// labels that are created there.
			myInitialize();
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
			this.gbTime = new System.Windows.Forms.GroupBox();
			this.lbNow = new System.Windows.Forms.Label();
			this.lbNrCasesCompleted = new System.Windows.Forms.Label();
			this.lbNrCasesGenerated = new System.Windows.Forms.Label();
			this.gbGenerated = new System.Windows.Forms.GroupBox();
			this.gbCompleted = new System.Windows.Forms.GroupBox();
			this.gbTime.SuspendLayout();
			this.gbGenerated.SuspendLayout();
			this.gbCompleted.SuspendLayout();
			this.SuspendLayout();
			// 
			// gbTime
			// 
			this.gbTime.Controls.Add(this.lbNow);
			this.gbTime.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.gbTime.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.gbTime.Location = new System.Drawing.Point(0, 0);
			this.gbTime.Name = "gbTime";
			this.gbTime.Size = new System.Drawing.Size(96, 40);
			this.gbTime.TabIndex = 47;
			this.gbTime.TabStop = false;
			this.gbTime.Text = "time elapsed";
			// 
			// lbNow
			// 
			this.lbNow.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.lbNow.BackColor = System.Drawing.SystemColors.ControlLightLight;
			this.lbNow.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.lbNow.Location = new System.Drawing.Point(8, 16);
			this.lbNow.Name = "lbNow";
			this.lbNow.Size = new System.Drawing.Size(80, 16);
			this.lbNow.TabIndex = 49;
			this.lbNow.Text = "0";
			this.lbNow.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// lbNrCasesCompleted
			// 
			this.lbNrCasesCompleted.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.lbNrCasesCompleted.BackColor = System.Drawing.SystemColors.ControlLightLight;
			this.lbNrCasesCompleted.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.lbNrCasesCompleted.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.lbNrCasesCompleted.Location = new System.Drawing.Point(16, 16);
			this.lbNrCasesCompleted.Name = "lbNrCasesCompleted";
			this.lbNrCasesCompleted.Size = new System.Drawing.Size(56, 16);
			this.lbNrCasesCompleted.TabIndex = 53;
			this.lbNrCasesCompleted.Text = "0";
			this.lbNrCasesCompleted.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// lbNrCasesGenerated
			// 
			this.lbNrCasesGenerated.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.lbNrCasesGenerated.BackColor = System.Drawing.SystemColors.ControlLightLight;
			this.lbNrCasesGenerated.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.lbNrCasesGenerated.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.lbNrCasesGenerated.Location = new System.Drawing.Point(16, 16);
			this.lbNrCasesGenerated.Name = "lbNrCasesGenerated";
			this.lbNrCasesGenerated.Size = new System.Drawing.Size(48, 16);
			this.lbNrCasesGenerated.TabIndex = 51;
			this.lbNrCasesGenerated.Text = "0";
			this.lbNrCasesGenerated.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// gbGenerated
			// 
			this.gbGenerated.Controls.Add(this.lbNrCasesGenerated);
			this.gbGenerated.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.gbGenerated.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.gbGenerated.Location = new System.Drawing.Point(104, 0);
			this.gbGenerated.Name = "gbGenerated";
			this.gbGenerated.Size = new System.Drawing.Size(80, 40);
			this.gbGenerated.TabIndex = 50;
			this.gbGenerated.TabStop = false;
			this.gbGenerated.Text = "# generated";
			// 
			// gbCompleted
			// 
			this.gbCompleted.Controls.Add(this.lbNrCasesCompleted);
			this.gbCompleted.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.gbCompleted.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.gbCompleted.Location = new System.Drawing.Point(192, 0);
			this.gbCompleted.Name = "gbCompleted";
			this.gbCompleted.Size = new System.Drawing.Size(88, 40);
			this.gbCompleted.TabIndex = 52;
			this.gbCompleted.TabStop = false;
			this.gbCompleted.Text = "# completed";
			// 
			// CurrentSimulationCounts
			// 
			this.Controls.Add(this.gbTime);
			this.Controls.Add(this.gbGenerated);
			this.Controls.Add(this.gbCompleted);
			this.Name = "CurrentSimulationCounts";
			this.Size = new System.Drawing.Size(280, 40);
			this.gbTime.ResumeLayout(false);
			this.gbGenerated.ResumeLayout(false);
			this.gbCompleted.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		private void myInitialize()
		{
			// The observers are added through the public properties, so they attach to the same
			// backing objects that outside code assigns through those properties.
			CurrentNrCasesGenerated.AddObserver(new ObserverDelegate(reflectCurrentNrCasesGenerated));
			CurrentNrCasesCompleted.AddObserver(new ObserverDelegate(reflectCurrentNrCasesCompleted));
			CurrentTime.AddObserver(new ObserverDelegate(reflectCurrentTime));
		}
		
		#endregion //constructor and destructor etc.
		//======================================================================
		#region data structure support
		//----------------------------------------------------------------------
		#region DataType = [(currentTime, currentNrCasesGenerated, currentNrCasesCompleted)]

		// implementation specific: choose to make DataLayer a readonly field so 
		// that it can be initialized within the declaration
		private readonly DoubleObservable CurrentTime__currentTime = new DoubleObservable(0);
		/// <summary>
		/// The counters start at zero, which matches the "0" the designer puts in each label.
		/// </summary>
		private readonly IntegerObservable CurrentNrCasesGenerated__currentNrCasesGenerated = new IntegerObservable(0);
		private readonly IntegerObservable CurrentNrCasesCompleted__currentNrCasesCompleted = new IntegerObservable(0);

		#endregion DataType = [(currentTime, currentNrCasesGenerated, currentNrCasesCompleted)]

		#region access to relevant data fields
		/// <summary>
		/// These are exposed as interfaces, and assigning Value on them is what drives the label
		/// updates; reportTabGeneral does this from game events and from Reset.
		/// </summary>
		public IDoubleObservable CurrentTime { get { return CurrentTime__currentTime; } }
		public IIntegerObservable CurrentNrCasesGenerated { get { return CurrentNrCasesGenerated__currentNrCasesGenerated; } }
		public IIntegerObservable CurrentNrCasesCompleted { get { return CurrentNrCasesCompleted__currentNrCasesCompleted; } }
		#endregion access to relevant data observationInterface.value fields

		#region Reflect Value Changes from Other Observationinterface.values If Any Simulation is Busy
		
		/// <summary>
		/// While the value is undefined nothing is written, so the label keeps the text it last
		/// showed. The format "#######0.##" always shows at least one integer digit and at most two
		/// decimals, so 3.5 shows as "3.5" and 7 as "7".
		/// </summary>
		private void reflectCurrentTime()
		{
			if (CurrentTime.IsDefined)
				lbNow.Text = CurrentTime.Value.ToString("#######0.##");
		}

		private void reflectCurrentNrCasesGenerated()
		{
			// For an integer the ".##" part adds no digits, so 42 is shown as "42".
			if (CurrentNrCasesGenerated.IsDefined)
				lbNrCasesGenerated.Text = CurrentNrCasesGenerated.Value.ToString("#######0.##");
		}

		private void reflectCurrentNrCasesCompleted()
		{
			if (CurrentNrCasesCompleted.IsDefined)
				lbNrCasesCompleted.Text = CurrentNrCasesCompleted.Value.ToString("#######0.##");
		}
		#endregion
		#endregion
	}
}
