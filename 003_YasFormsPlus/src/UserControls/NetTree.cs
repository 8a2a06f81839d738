/*
 * Wraps a NetTreeView in a group box whose caption mirrors the control's own Text. Two handlers
 * copy Text into the caption and the caption into Text, and an inequality check stops them from
 * updating each other in a loop. SetNet, SetNetSelector and SetDocumentConverter only forward to
 * the inner tree view.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using PNMLUtilities;
using PNML;
using PNML.Collections;

namespace YasFormsPlus.UserControls
{
	public class NetTree : System.Windows.Forms.UserControl
	{
		private NetTreeView tvNet;
		private System.Windows.Forms.GroupBox gbTreeview;
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public NetTree()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
			// This is subscribed after InitializeComponent, so the designer caption "hierarchy"
			// set there is not copied into this control's Text.
			gbTreeview.TextChanged +=new EventHandler(gbTreeview_TextChanged);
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
			this.gbTreeview = new System.Windows.Forms.GroupBox();
			this.tvNet = new NetTreeView();
			this.gbTreeview.SuspendLayout();
			this.SuspendLayout();
			// 
			// gbTreeview
			// 
			this.gbTreeview.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.gbTreeview.Controls.Add(this.tvNet);
			this.gbTreeview.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.gbTreeview.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
			this.gbTreeview.Location = new System.Drawing.Point(0, -3);
			this.gbTreeview.Name = "gbTreeview";
			this.gbTreeview.Size = new System.Drawing.Size(150, 153);
			this.gbTreeview.TabIndex = 39;
			this.gbTreeview.TabStop = false;
			this.gbTreeview.Text = "hierarchy";
			// 
			// tvNet
			// 
			this.tvNet.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.tvNet.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.tvNet.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.tvNet.Location = new System.Drawing.Point(6, 15);
			this.tvNet.Name = "tvNet";
			this.tvNet.ShowNodeToolTips = true;
			this.tvNet.Size = new System.Drawing.Size(138, 132);
			this.tvNet.Sorted = true;
			this.tvNet.TabIndex = 16;
			// 
			// NetTree
			// 
			this.Controls.Add(this.gbTreeview);
			this.DoubleBuffered = true;
			this.Name = "NetTree";
			this.gbTreeview.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		protected override void OnTextChanged(EventArgs e)
		{
			// This check breaks the loop with gbTreeview_TextChanged, which copies the caption
			// back into Text.
			if(gbTreeview.Text != this.Text)
			{
				this.gbTreeview.Text = this.Text;
			}
			base.OnTextChanged(e);
		}
		private void gbTreeview_TextChanged(object sender, EventArgs e)
		{
			if(gbTreeview.Text != this.Text)
			{
				// Setting base.Text still runs the overridden OnTextChanged, which finds the two
				// texts equal and only raises the base event.
				base.Text = this.gbTreeview.Text;
			}
		}
		public void SetNet(IPNMLNet net)
		{
			this.tvNet.SetNet(net);
		}
		public void SetNetSelector(Command netSelector)
		{
			this.tvNet.SetNetSelector(netSelector);
		}
		public void SetDocumentConverter(PNMLConverter<IPNMLNet, PNMLDocument> net2doc)
		{
			this.tvNet.SetDocumentConverter(net2doc);
		}
	}
}
