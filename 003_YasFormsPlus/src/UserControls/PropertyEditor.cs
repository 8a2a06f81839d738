using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using PNML;
using PNMLUtilities;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Summary description for PropertyEditor.
	/// </summary>
	public class PropertyEditor : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components;
		private System.Windows.Forms.PropertyGrid pg;

		public PropertyEditor()
		{
			//
			// Required for Windows Form Designer support
			//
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
			this.pg = new System.Windows.Forms.PropertyGrid();
			this.SuspendLayout();
			// 
			// pg
			// 
			this.pg.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.pg.CommandsVisibleIfAvailable = true;
			this.pg.LargeButtons = false;
			this.pg.LineColor = System.Drawing.SystemColors.ScrollBar;
			this.pg.Location = new System.Drawing.Point(8, 8);
			this.pg.Name = "pg";
			this.pg.Size = new System.Drawing.Size(208, 304);
			this.pg.TabIndex = 0;
			this.pg.Text = "properties";
			this.pg.ViewBackColor = System.Drawing.SystemColors.Window;
			this.pg.ViewForeColor = System.Drawing.SystemColors.WindowText;
			// 
			// PropertyEditor
			// 
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.pg});
			this.Name = "PropertyEditor";
			this.Size = new System.Drawing.Size(224, 320);
			this.ResumeLayout(false);

		}
		#endregion
		public IPNMLObject SelectedObject
		{
			get
			{
				// The cast throws if the grid was given an object that is not an IPNMLObject. A
				// null selection returns null.
				return (IPNMLObject)pg.SelectedObject;
			}
			set
			{
				// The grid lists the public properties of the value and writes edits straight back
				// to it. Null empties the grid.
				pg.SelectedObject = value;
			}
		}
	}
}
