/*
 * Lets the user pick one stopping bound for automatic simulation (a time limit, a count of
 * generated cases or a count of completed cases) and keeps three observables in step with the
 * controls in both directions. A radio button sets whether its observable is defined, and the
 * numeric box next to it supplies the value. The observers registered in the constructor copy
 * outside changes back into the boxes and radio buttons. InitializeComponent must run before
 * myInitialize, because those observers write to the controls it creates.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using PNMLUtilities;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Summary description for MaxSimulationCounts.
	/// </summary>
	public class MaxSimulationCounts : System.Windows.Forms.UserControl
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components;
		private System.Windows.Forms.GroupBox gbAutoGame;
		private System.Windows.Forms.NumericUpDown nudMaxTime;
		private System.Windows.Forms.NumericUpDown nudMaxNrCasesCompleted;
		private System.Windows.Forms.Label lbWhile;
		private System.Windows.Forms.RadioButton rbMaxTime;
		private System.Windows.Forms.RadioButton rbMaxNrCasesCompleted;
		private System.Windows.Forms.RadioButton rbMaxNrCasesGenerated;
		private System.Windows.Forms.NumericUpDown nudMaxNrCasesGenerated;

		/// <summary>
		/// Backing stores for the three public observable properties, each built with 0. They are
		/// readonly so the observers added in myInitialize stay attached to the same objects for
		/// the life of the control.
		/// </summary>
		private readonly DoubleObservable    MaxTime__maxTime                  = new DoubleObservable(0);

		private readonly IntegerObservable   MaxNrCasesGenerated__maxNrCasesGenerated  = new IntegerObservable(0);

		private readonly IntegerObservable   MaxNrCasesCompleted__maxNrCasesCompleted  = new IntegerObservable(0);

		public MaxSimulationCounts()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// Runs after InitializeComponent so the reflect methods find the boxes and radio
			// buttons already created.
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
			this.gbAutoGame = new System.Windows.Forms.GroupBox();
			this.VisibleChanged += new System.EventHandler(this.MaxSimulationCounts_VisibleChanged);
			this.rbMaxNrCasesGenerated = new System.Windows.Forms.RadioButton();
			this.rbMaxNrCasesGenerated.CheckedChanged += new System.EventHandler(this.cbMaxNrCasesGenerated_CheckedChanged);
			this.nudMaxNrCasesGenerated = new System.Windows.Forms.NumericUpDown();
			this.nudMaxNrCasesGenerated.ValueChanged += new System.EventHandler(this.nudMaxNrCasesGenerated_ValueChanged);
			this.nudMaxNrCasesGenerated.KeyUp += new System.Windows.Forms.KeyEventHandler(this.nudMaxNrCasesGenerated_KeyUp);
			this.rbMaxNrCasesCompleted = new System.Windows.Forms.RadioButton();
			this.rbMaxNrCasesCompleted.CheckedChanged += new System.EventHandler(this.cbMaxNrCasesCompleted_CheckedChanged);
			this.rbMaxTime = new System.Windows.Forms.RadioButton();
			this.rbMaxTime.CheckedChanged += new System.EventHandler(this.rbMaxTime_CheckedChanged);
			this.nudMaxTime = new System.Windows.Forms.NumericUpDown();
			this.nudMaxTime.ValueChanged += new System.EventHandler(this.nudMaxTime_ValueChanged);
			this.nudMaxTime.KeyUp += new System.Windows.Forms.KeyEventHandler(this.nudMaxTime_KeyUp);
			this.nudMaxNrCasesCompleted = new System.Windows.Forms.NumericUpDown();
			this.nudMaxNrCasesCompleted.ValueChanged += new System.EventHandler(this.nudMaxNrCasesCompleted_ValueChanged);
			this.nudMaxNrCasesCompleted.KeyUp += new System.Windows.Forms.KeyEventHandler(this.nudMaxNrCasesCompleted_KeyUp);
			this.lbWhile = new System.Windows.Forms.Label();
			this.gbAutoGame.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.nudMaxNrCasesGenerated)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.nudMaxTime)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.nudMaxNrCasesCompleted)).BeginInit();
			this.SuspendLayout();
			// 
			// gbAutoGame
			// 
			this.gbAutoGame.Controls.AddRange(new System.Windows.Forms.Control[] {
																					 this.rbMaxNrCasesGenerated,
																					 this.nudMaxNrCasesGenerated,
																					 this.rbMaxNrCasesCompleted,
																					 this.rbMaxTime,
																					 this.nudMaxTime,
																					 this.nudMaxNrCasesCompleted,
																					 this.lbWhile});
			this.gbAutoGame.Dock = System.Windows.Forms.DockStyle.Fill;
			this.gbAutoGame.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.gbAutoGame.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, 
				System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.gbAutoGame.Location = new System.Drawing.Point(0, 0);
			this.gbAutoGame.Name = "gbAutoGame";
			this.gbAutoGame.Size = new System.Drawing.Size(128, 192);
			this.gbAutoGame.TabIndex = 54;
			this.gbAutoGame.TabStop = false;
			this.gbAutoGame.Text = "Automatic simulation";
			// 
			// rbMaxNrCasesGenerated
			// 
			this.rbMaxNrCasesGenerated.Location = new System.Drawing.Point(16, 80);
			this.rbMaxNrCasesGenerated.Name = "rbMaxNrCasesGenerated";
			this.rbMaxNrCasesGenerated.Size = new System.Drawing.Size(96, 24);
			this.rbMaxNrCasesGenerated.TabIndex = 57;
			this.rbMaxNrCasesGenerated.Text = "# generated =";
			// 
			// nudMaxNrCasesGenerated
			// 
			this.nudMaxNrCasesGenerated.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right));
			this.nudMaxNrCasesGenerated.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, 
				System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.nudMaxNrCasesGenerated.Location = new System.Drawing.Point(48, 104);
			this.nudMaxNrCasesGenerated.Maximum = new System.Decimal(new int[] {
																				   2147483647,
																				   0,
																				   0,
																				   0});
			this.nudMaxNrCasesGenerated.Name = "nudMaxNrCasesGenerated";
			this.nudMaxNrCasesGenerated.Size = new System.Drawing.Size(64, 20);
			this.nudMaxNrCasesGenerated.TabIndex = 56;
			this.nudMaxNrCasesGenerated.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
			// 
			// rbMaxNrCasesCompleted
			// 
			this.rbMaxNrCasesCompleted.Location = new System.Drawing.Point(16, 128);
			this.rbMaxNrCasesCompleted.Name = "rbMaxNrCasesCompleted";
			this.rbMaxNrCasesCompleted.Size = new System.Drawing.Size(96, 24);
			this.rbMaxNrCasesCompleted.TabIndex = 55;
			this.rbMaxNrCasesCompleted.Text = "# completed =";
			// 
			// rbMaxTime
			// 
			this.rbMaxTime.Location = new System.Drawing.Point(16, 40);
			this.rbMaxTime.Name = "rbMaxTime";
			this.rbMaxTime.Size = new System.Drawing.Size(64, 16);
			this.rbMaxTime.TabIndex = 54;
			this.rbMaxTime.Text = "time >";
			// 
			// nudMaxTime
			// 
			this.nudMaxTime.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right));
			this.nudMaxTime.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, 
				System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.nudMaxTime.Location = new System.Drawing.Point(48, 56);
			this.nudMaxTime.Maximum = new System.Decimal(new int[] {
																	   2147483647,
																	   0,
																	   0,
																	   0});
			this.nudMaxTime.Name = "nudMaxTime";
			this.nudMaxTime.Size = new System.Drawing.Size(64, 20);
			this.nudMaxTime.TabIndex = 40;
			this.nudMaxTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
			this.nudMaxTime.ThousandsSeparator = true;
			// 
			// nudMaxNrCasesCompleted
			// 
			this.nudMaxNrCasesCompleted.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right));
			this.nudMaxNrCasesCompleted.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, 
				System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.nudMaxNrCasesCompleted.Location = new System.Drawing.Point(48, 152);
			this.nudMaxNrCasesCompleted.Maximum = new System.Decimal(new int[] {
																				   2147483647,
																				   0,
																				   0,
																				   0});
			this.nudMaxNrCasesCompleted.Name = "nudMaxNrCasesCompleted";
			this.nudMaxNrCasesCompleted.Size = new System.Drawing.Size(64, 20);
			this.nudMaxNrCasesCompleted.TabIndex = 44;
			this.nudMaxNrCasesCompleted.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
			// 
			// lbWhile
			// 
			this.lbWhile.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.lbWhile.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, 
				System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.lbWhile.Location = new System.Drawing.Point(8, 16);
			this.lbWhile.Name = "lbWhile";
			this.lbWhile.Size = new System.Drawing.Size(106, 16);
			this.lbWhile.TabIndex = 48;
			this.lbWhile.Text = "continues until ...";
			this.lbWhile.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// MaxSimulationCounts
			// 
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.gbAutoGame});
			this.Name = "MaxSimulationCounts";
			this.Size = new System.Drawing.Size(128, 192);
			this.gbAutoGame.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.nudMaxNrCasesGenerated)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.nudMaxTime)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.nudMaxNrCasesCompleted)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		///<summary>
		/// @brief  Registers the observers
		///
		/// This method is called in the constructor for the observers (of this object)
		/// and has the effect that the GUI is synchronized with reality.
		///</summary>
		private void myInitialize()
		{
			try
			{
				MaxNrCasesGenerated.AddObserver(new ObserverDelegate(this.reflectMaxNrCasesGenerated));
				MaxNrCasesCompleted.AddObserver(new ObserverDelegate(this.reflectMaxNrCasesCompleted));
				MaxTime.AddObserver(new ObserverDelegate(this.reflectMaxTime));
			}
			catch (Exception) { }
		}

		///<summary>
		/// @name   Observable properties
		///
		/// _PROPERTY_ is an observable version of Simulator _PROPERTY_
		///
		/// @note   MaxTime, MaxNrCasesGenerated, MaxNrCasesCompleted
		///</summary>
		#region MaxTime 	0
		public IDoubleObservable MaxTime
		{
			get
			{
				return this.MaxTime__maxTime;
			}
		}
		#endregion
		#region MaxNrCasesGenerated 	0
		public IIntegerObservable MaxNrCasesGenerated
		{
			get
			{
				return this.MaxNrCasesGenerated__maxNrCasesGenerated;
			}
		}
		#endregion
		#region MaxNrCasesCompleted 	0
		public IIntegerObservable MaxNrCasesCompleted
		{
			get
			{
				return this.MaxNrCasesCompleted__maxNrCasesCompleted;
			}
		}
		#endregion

		///<summary>
		///@brief  Event observer
		/// 
		/// MaxTime has changed (or MaxSimulationCounts has been initialized)
		///</summary>
		private void reflectMaxTime()
		{
			if (MaxTime.IsDefined)
			{
				// Writes Text rather than Value, formatted with up to two decimals, so 12.5 shows
				// as "12.5" and 3 as "3". Checking the radio button fires
				// rbMaxTime_CheckedChanged, which only sets IsDefined to true again because it is
				// already true.
				nudMaxTime.Text = MaxTime.Value.ToString ("#######0.##");
				// Radio buttons in one group box uncheck each other, so defining this bound clears
				// the other two buttons, and their handlers then mark those observables undefined.
				rbMaxTime.Checked = true;   
			} 
			else 
			{
				rbMaxTime.Checked = false;
			}
		}

		///<summary>
		/// @brief  Event observer
		///
		/// Maximum number of generated cases has changed (or MaxSimulationCounts has been initialized)
		///</summary>
		private void reflectMaxNrCasesGenerated()
		{
			if (MaxNrCasesGenerated.IsDefined)
			{
				// Integer counts show without decimals, for example 50 as "50".
				nudMaxNrCasesGenerated.Text = MaxNrCasesGenerated.Value.ToString("#######0.##");
				rbMaxNrCasesGenerated.Checked = true;   
			} 
			else 
			{
				rbMaxNrCasesGenerated.Checked = false;
			}
		}

		///<summary>
		///@brief  Event observer
		///
		///Maximum number of completed cases has changed (or MaxSimulationCounts has been initialized)
		///</summary>
		private void reflectMaxNrCasesCompleted()
		{
			if (MaxNrCasesCompleted.IsDefined)
			{
				nudMaxNrCasesCompleted.Text = MaxNrCasesCompleted.Value.ToString("#######0.##");
				rbMaxNrCasesCompleted.Checked = true;   
			} 
			else 
			{
				rbMaxNrCasesCompleted.Checked = false;
			}
		}

		#region MaxTime 	0
		private void rbMaxTime_CheckedChanged(object sender, System.EventArgs e)
		{
			// The value is copied before IsDefined changes, so an observer woken by IsDefined
			// already sees the box's number. For example, with 100 in the box and MaxTime
			// undefined, checking the button stores 100 first and then sets IsDefined to true.
			// Unchecking keeps the stored value and only clears IsDefined.
			if (!MaxTime.IsDefined) {
				MaxTime.Value = Convert.ToDouble (this.nudMaxTime.Value);
			}
			MaxTime.IsDefined = rbMaxTime.Checked;
		}

		private void nudMaxTime_ValueChanged(object sender, System.EventArgs e)
		{
			// Edits in the box reach the observable only while its bound is selected. Otherwise
			// the number waits until the radio button is checked.
			if (MaxTime.IsDefined) {
				MaxTime.Value = Convert.ToDouble (this.nudMaxTime.Value);
			}
		}

		/// <summary>
		/// Passes typed input on at each key release instead of waiting for ValueChanged.
		/// </summary>
		private void nudMaxTime_KeyUp(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			this.nudMaxTime_ValueChanged (sender, e);
		}
		#endregion
		#region MaxNrCasesGenerated 	0
		private void cbMaxNrCasesGenerated_CheckedChanged(object sender, System.EventArgs e)
		{
			if (!MaxNrCasesGenerated.IsDefined) {
				// The box maximum is int.MaxValue and it shows no decimals, so the conversion to
				// int stays in range.
				MaxNrCasesGenerated.Value = Convert.ToInt32 (this.nudMaxNrCasesGenerated.Value);
			}
			MaxNrCasesGenerated.IsDefined = rbMaxNrCasesGenerated.Checked;
		}

		private void nudMaxNrCasesGenerated_ValueChanged(object sender, System.EventArgs e)
		{
			if (MaxNrCasesGenerated.IsDefined) {
				MaxNrCasesGenerated.Value = Convert.ToInt32 (this.nudMaxNrCasesGenerated.Value);
			}
		}

		private void nudMaxNrCasesGenerated_KeyUp(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			this.nudMaxNrCasesGenerated_ValueChanged (sender, e);
		}
		#endregion
		#region MaxNrCasesCompleted 	0
		private void cbMaxNrCasesCompleted_CheckedChanged(object sender, System.EventArgs e)
		{
			if (!MaxNrCasesCompleted.IsDefined) {
				// Same order as for MaxTime: the completed-case count is stored before the bound
				// is marked defined.
				MaxNrCasesCompleted.Value = Convert.ToInt32 (this.nudMaxNrCasesCompleted.Value);
			}
			MaxNrCasesCompleted.IsDefined = rbMaxNrCasesCompleted.Checked;
		}

		private void nudMaxNrCasesCompleted_ValueChanged(object sender, System.EventArgs e)
		{
			if (MaxNrCasesCompleted.IsDefined) {
				MaxNrCasesCompleted.Value = Convert.ToInt32 (this.nudMaxNrCasesCompleted.Value);
			}
		}

		private void nudMaxNrCasesCompleted_KeyUp(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			this.nudMaxNrCasesCompleted_ValueChanged (sender, e);
		}
		#endregion

		private void MaxSimulationCounts_VisibleChanged(object sender, EventArgs e)
		{
		}
	}
}
