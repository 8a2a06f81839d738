/*
 * Arranges tab pages in a tree of nested TilingTabControl nodes: a leaf holds one TabControl
 * filling it, and a split node holds two child nodes separated by a Splitter. Split, MoveByOne,
 * Add, Delete and SelectedIndex work from the selected tab page, which is stored only at the root
 * and reached from any node through selectedTab. Handlers hooked when a TabControl enters a node
 * keep that selection current as pages are added, clicked, shown or removed. When a leaf's last
 * page is deleted or moved away, the leaf collapses and its sibling's contents take over the
 * parent.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// Summary description for TilingTabControl.
	/// </summary>
	public class TilingTabControl : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components;

		public TilingTabControl()
		{

			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// A new root starts as a single leaf, so Add has a TabControl to put pages into from
			// the start.
			addInitiaTabControl();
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

		#region Windows.Forms Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// TilingTabControl
			// 
			this.Name = "TilingTabControl";
			this.ControlAdded += new ControlEventHandler(TilingTabControl_ControlAdded);
			this.Size = new System.Drawing.Size(336, 336);
			this.ResumeLayout(false);
		}
		#endregion

		public void addInitiaTabControl()
		{
			TabControl tc = new TabControl();
			Controls.Add(tc);
			tc.Dock = DockStyle.Fill;
		}

		/// <summary>
		/// Used by Split to wrap an existing TabControl in a new leaf. It detaches the TabControl
		/// from its current parent instead of creating a fresh one.
		/// </summary>
		private TilingTabControl(TabControl tc)
		{
			InitializeComponent();
			Control prnt = tc.Parent;
			if (prnt!=null)
				prnt.Controls.Remove(tc);
			Controls.Add(tc);
			tc.Dock=DockStyle.Fill;
		}

		/// <summary>
		/// Walks up to the root, so every node reads and writes the same selection. The setter also
		/// makes the page the visible tab of its own TabControl.
		/// </summary>
		TabPage selectedTab
		{
			get
			{
				if (!(Parent is TilingTabControl))
					return _lastTabPageSelected;
  
				return ((TilingTabControl)Parent).selectedTab;
			}
			set
			{
				if (value != null && value.Parent != null)
					((TabControl)value.Parent).SelectedTab = value;

				if (!(Parent is TilingTabControl))
				{
					_lastTabPageSelected = value;
					return;
				}
			
				((TilingTabControl)Parent).selectedTab = value;
			}
		}
		
		/// <summary>
		/// Only the root's copy is ever read or written; nested nodes forward to their parent.
		/// </summary>
		TabPage _lastTabPageSelected;

		TabControl activeTabControl
		{
			get
			{
				TabPage tp = selectedTab;
				// With nothing selected, falls back to the first leaf reached by always descending
				// into the lowest-indexed child node.
				TilingTabControl ttc = (tp == null) ? getNextTTCLeafIn(this, true) : (TilingTabControl)tp.Parent.Parent;
				// In a leaf, the only child control is its TabControl.
				return (TabControl)ttc.Controls[0];
			}
		}

		/// <summary>
		/// Descends repeatedly into the first (forward) or last (backward) child TilingTabControl,
		/// skipping Splitters and TabControls, and returns the node that has none.
		/// </summary>
		static TilingTabControl getNextTTCLeafIn(TilingTabControl ttc, bool forward)
		{
			Control.ControlCollection ccc = ttc.Controls;
			
			if (forward)
			{
				foreach (Control c in ccc)
					if (c is TilingTabControl)
						return getNextTTCLeafIn((TilingTabControl)c, forward);
			}
			else
			{
				for (int i = ccc.Count - 1; i >= 0; --i)
				{
					Control c = ccc[i];
					if (c is TilingTabControl)
						return getNextTTCLeafIn((TilingTabControl)c, forward);
				}
			}
			return ttc;
		}

		/// <summary>
		/// Looks for the nearest sibling node after (forward) or before ttc in the parent's
		/// collection and returns that sibling's leaf. If there is none and searchUp is set, it
		/// repeats the search from the parent; it returns null once it reaches a node with no
		/// parent or a parent that is not a TilingTabControl.
		/// </summary>
		static TilingTabControl getNextTTCLeafPast(TilingTabControl ttc, bool forward, bool searchUp)
		{
			if (ttc.Parent == null)
				return null;

			Control.ControlCollection ccc = ttc.Parent.Controls;
			if (forward)
			{
				for (int i = ccc.IndexOf(ttc)+1; i <= ttc.Parent.Controls.Count - 1; ++i)
				{
					Control c = ccc[i];
					if (c is TilingTabControl)
						return getNextTTCLeafIn((TilingTabControl)c, forward);
				}
			}
			else
			{
				for (int i = ccc.IndexOf(ttc)-1; i >= 0; --i)
				{
					Control c = ccc[i];
					if (c is TilingTabControl)
						return getNextTTCLeafIn((TilingTabControl)c, forward);
				}
			}

			if (searchUp && ttc.Parent is TilingTabControl)
				return getNextTTCLeafPast((TilingTabControl)ttc.Parent, forward, searchUp);

			return null;
		}

		/// <summary>
		/// Collapses a nested leaf whose only content is an empty TabControl. A leaf with no
		/// controls also qualifies, because the loop below then finds nothing to reject.
		/// </summary>
		private void deleteIfEmptyChild()
		{
			Control myParent = Parent;
			if (myParent == null || !(myParent is TilingTabControl))
				return;
			if (Controls.Count > 1)
				return;
			foreach (Control c in Controls)
				if (!(c is TabControl && ((TabControl)c).TabPages.Count == 0))
					return;
			TilingTabControl onlySibling = null;
			Control.ControlCollection coll = myParent.Controls;
			foreach (Control c in coll)
			{
				if (c != this && c is TilingTabControl)
				{
					onlySibling = (TilingTabControl)c;
					break;
				}
			}
			if (onlySibling == null)
				return;

			// The parent's controls are copied out before Clear so they can still be disposed
			// afterwards. They include this node, the Splitter and the sibling being emptied.
			Control[] temp = new Control[coll.Count];
			coll.CopyTo(temp, 0);
			coll.Clear();
			
			Control[] temp2 = new Control[onlySibling.Controls.Count];
			onlySibling.Controls.CopyTo(temp2, 0);
			// Moving the sibling's children into the parent removes them from the sibling, so the
			// parent takes over the sibling's layout unchanged.
			foreach (Control c in temp2)
				coll.Add(c);
			foreach (Control c in temp)
				c.Dispose();
		}


		public void Split(bool horizontally)
		{
			TabPage tp = selectedTab;
			if (tp == null)
				return;
			TabControl tc = null;
			TilingTabControl ttc = null;
			try
			{
				tc = (TabControl)tp.Parent;
				ttc = (TilingTabControl)tc.Parent;
			}
			catch (Exception e)
			{
				throw new ApplicationException("BUG: invariant violated: the active tab is not in a TilingTabControl", e);
			}

			if (ttc == null)
				return;
				
			// Splitting needs at least one page before the selected one; those pages go to the new
			// pane.
			if (tc.TabPages.IndexOf(tp) == 0)
				return;


			DockStyle ds;
			if (horizontally)
				ds = DockStyle.Top;
			else
				ds = DockStyle.Left;

			TabControl newTC = new TabControl();
			
			
			
			// Adding a page to newTC removes it from tc, so index 0 is taken i times. Example:
			// pages A,B,C,D with C selected (i = 2) moves A and B, leaving C,D in tc.
			for (int i = tc.TabPages.IndexOf(tp), j = 0; j <= i-1; ++j)
			{
				newTC.TabPages.Add(tc.TabPages[0]);
			}
			
			TilingTabControl newTTC = new TilingTabControl(newTC);
			newTTC.Dock=ds;
			
			Splitter splitter = new Splitter();
			splitter.Dock=ds;

			TilingTabControl existingTTC = new TilingTabControl(tc);
			existingTTC.Dock=DockStyle.Fill;
			// WinForms docks the last-added control first, so adding in the order fill, splitter,
			// new pane makes the new pane claim the top or left edge. The splitter sits beside it,
			// and the existing pane fills the rest.
			ttc.Controls.Add(existingTTC);
			
			ttc.Controls.Add(splitter);
			ttc.Controls.Add(newTTC);
			// Restores the selection after the restructuring, and makes tp the visible tab again.
			selectedTab = tp;
			if (ds == DockStyle.Left)
				newTTC.Width = ttc.Width / 2;
			else
				newTTC.Height = ttc.Height / 2;
		}

		public void MoveByOne(bool forward)
		{
			TabPage tp = selectedTab;
			if (tp == null)
				return;

			TilingTabControl oldTTC = null;
			try
			{
				oldTTC = (TilingTabControl)tp.Parent.Parent;
			}
			catch (Exception e)
			{
				throw new ApplicationException("BUG: invariant violated: the active tab is not in a TilingTabControl", e);
			}
			
			if (oldTTC == null)
				return;
			
			// The search direction is inverted: forward looks at lower collection indices.
			TilingTabControl newTTC = getNextTTCLeafPast(oldTTC, !forward, true);
			if (newTTC == null)
				return;

			foreach (Control ctrl in newTTC.Controls)
			{
				if (ctrl is TabControl)
				{
					TabControl tc = (TabControl)ctrl;
					if (forward)
					{
						TabPage[] ctrlA = new TabPage[tc.TabPages.Count];
						for (int i = 0; i <= tc.TabPages.Count-1; ++i)
							ctrlA[i] = tc.TabPages[i];
						tc.TabPages.Clear();
						// Moving forward puts the page at the front of the destination's tabs;
						// moving backward appends it at the end.
						tc.TabPages.Add(tp);
						tc.TabPages.AddRange(ctrlA);
					}
					else
					{
						tc.TabPages.Add(tp);
					}
				}
			}
			// The page has already left oldTTC, so that leaf may now be empty and collapse.
			oldTTC.deleteIfEmptyChild();
			selectedTab = tp;
		}

		public virtual void Add(Control ctrl)
		{
			if (activeTabControl == null)
				return;
			TabPage tp;
			
			if (ctrl is TabPage)
			{
				tp = (TabPage)ctrl;
			}
			else
			{
				// Other controls are wrapped in a page whose title stays in sync with the
				// control's Text and fills it.
				tp = new TabPageWithTextOf(ctrl);
				tp.Controls.Add(ctrl);
				ctrl.Dock = DockStyle.Fill;
			}
			activeTabControl.TabPages.Add(tp);
		}

		void bindText(Control c1, Control c2)
		{
		}

		/// <summary>
		/// Keeps a tab page's Text and the wrapped control's Text equal in both directions. Each
		/// handler copies only on a difference, so the two TextChanged events stop after one round
		/// trip.
		/// </summary>
		class TabPageWithTextOf : TabPage
		{
			Control _ctrl;
			
			public TabPageWithTextOf(Control ctrl)
			{
				_ctrl = ctrl;
				Text = _ctrl.Text;
				TextChanged += new EventHandler(setControlText);
				ctrl.TextChanged += new EventHandler(setTabPageText);
			}

			private void setTabPageText(Object sender, EventArgs e)
			{
				Control c = (Control)sender;
				if (c.Text != Text)
					Text = c.Text;
			}

			private void setControlText(Object sender, EventArgs e)
			{		
				if (_ctrl.Text != Text)
					_ctrl.Text = Text;
			}



		}


		public void Delete()
		{
			TabPage tp = selectedTab;
			if (tp == null)
				return;
			Control c = tp.Parent;
			if (c == null)
				return;
			c.Controls.Remove(tp);
			tp.Dispose();
			Control c2 = c.Parent;
			// Removing the page may leave its leaf empty, so the leaf gets a chance to collapse.
			if (c2 is TilingTabControl)
				((TilingTabControl)c2).deleteIfEmptyChild();
		}

		public int SelectedIndex
		{
			get
			{
				return activeTabControl.SelectedIndex;
			}
			set
			{
				activeTabControl.SelectedIndex = value;
			}
		}

		/// <summary>
		/// Hooks page additions and removals on each TabControl placed directly in this node. The
		/// handlers update the shared root selection.
		/// </summary>
		private void TilingTabControl_ControlAdded(object sender, ControlEventArgs e)
		{
			if (e.Control is TabControl)
			{
				e.Control.ControlRemoved += new ControlEventHandler(TabControl_ControlRemoved);
				e.Control.ControlAdded += new ControlEventHandler(TabControl_ControlAdded);

			}
		}

		private void TabControl_ControlRemoved(object sender, ControlEventArgs e)
		{
			if (selectedTab == e.Control)
				selectedTab = null;
		}

		private void TabControl_ControlAdded(object sender, ControlEventArgs e)
		{
			if (!(sender is TabControl))
				return;
			// A newly added page becomes the selection. Its Click and VisibleChanged events, plus
			// its TabControl's Click and tab changes, then keep the selection following the user.
			selectedTab = (TabPage)e.Control;
			e.Control.VisibleChanged += new EventHandler(TabPage_Selected);
			e.Control.Click += new EventHandler(TabPage_Selected);
			e.Control.Parent.Click+= new EventHandler(TabControl_GotFocus);
			((TabControl)e.Control.Parent).SelectedIndexChanged+= new EventHandler(TabControl_GotFocus);
		}

		private void TabPage_Selected(object sender, EventArgs e)
		{
			if (!(sender is TabPage))
				return;
			TabPage tp = (TabPage)sender;
			// VisibleChanged can fire while a page is being torn down; such a page must not become
			// the selection.
			if (tp.Disposing || tp.IsDisposed)
				return;
			if (tp.Visible)
				selectedTab = tp;
		}

		private void TabControl_GotFocus(object sender, EventArgs e)
		{
			if (!(sender is TabControl))
				return;
			TabControl tc = (TabControl)sender;
			if (tc.SelectedTab == null)
				return;
			TabPage_Selected(tc.SelectedTab, e);
		}
	}
}
