/*
 * Lists, in a sorted tree, each net of a document that holds in-pages with interface places, with
 * those in-pages as its child nodes. Setting TemplateFilename imports a file and passes it to
 * NetWithInteractionPatterns, which scans every net returned by AllNets through
 * interactionPatternsDirectlyIn and interfacePlaces, and rebuilds the tree only when at least one
 * pattern turns up. Selecting a node marks it red and underlined, can start label editing, and
 * reports a subnet to the name provider. A finished label edit renames that subnet's net, and each
 * invalidation refreshes subnet labels from their nets.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

using PNMLIO;
using PNMLImaging;
using PNMLUtilities;
using PNML;
using PNML.Collections;

namespace YasFormsPlus.UserControls
{
	/// <summary>
	/// A user control displaying a net's interaction patterns.
	/// </summary>
	public class InterPatTreeView : UserControl
	{
		private TreeView tvInterPat;
		private Container components;
		/// <summary>
		/// Node whose label edit was begun on selection; reset to null whenever that edit is ended
		/// here.
		/// </summary>
		TreeNode _nodeBeingEdited;

		private string fTemplateFilename;
		/// <summary>
		/// Subnet to in-page to interface places; assigned only when a scan finds at least one
		/// pattern.
		/// </summary>
		private IDictionary<IPNMLNet, IDictionary<PNMLInPage, IPNMLsRO<PNMLPlace>>> _interactionPatterns;
		private IDNamer _netNameProvider;
		/// <summary>
		/// Starts as an empty document, so the getter has a net before any is assigned.
		/// </summary>
		private IPNMLNet _net = new PNMLDocument();

		public InterPatTreeView()
		{
			InitializeComponent();
		}
	
		protected override void Dispose( bool disposing )
		{
			if( disposing && components != null) components.Dispose();
			base.Dispose(disposing);
		}

		#region Component Designer generated code
		[DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.tvInterPat = new System.Windows.Forms.TreeView();
			this.SuspendLayout();
			// 
			// tvInterPat
			// 
			this.tvInterPat.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.tvInterPat.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.tvInterPat.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tvInterPat.LabelEdit = true;
			this.tvInterPat.Location = new System.Drawing.Point(3, 3);
			this.tvInterPat.Name = "tvInterPat";
			this.tvInterPat.Size = new System.Drawing.Size(144, 144);
			this.tvInterPat.Sorted = true;
			this.tvInterPat.TabIndex = 17;
			this.tvInterPat.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tvNet_AfterSelect);
			this.tvInterPat.AfterLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(this.tvNet_AfterLabelEdit);
			this.tvInterPat.Leave += new System.EventHandler(this.tvNet_Leave);
			// 
			// InterPatTreeView
			// 
			this.Controls.Add(this.tvInterPat);
			this.Name = "InterPatTreeView";
			this.ResumeLayout(false);

		}
		#endregion
		
		#region ======= Public Interface ======
		[Browsable(true)]
		public override string Text
		{
			get { return tvInterPat.Text; }
			set 
			{ 
				base.Text = value;
				tvInterPat.Text = value; 
			}
		}

		/// <summary>
		/// Undoes the highlight set in tvNet_AfterSelect for a node and, recursively, all of its
		/// children.
		/// </summary>
		private void makeAllTreeNodesBlack(TreeNode treeNode)
		{
			treeNode.ForeColor = Color.Black;
			// The font is read before NodeFont is cleared so the underline font can still be
			// disposed; nodes without their own font give null and skip disposal.
			Font underlined = treeNode.NodeFont;
			treeNode.NodeFont = null;
			if (underlined != null) underlined.Dispose();
			foreach (TreeNode t in treeNode.Nodes)
				makeAllTreeNodesBlack(t);
		}

		public bool MayModifyNet
		{
			get { return tvInterPat.LabelEdit; }
			set { tvInterPat.LabelEdit = value; }
		}
		#endregion
		
		#region ============ Implementation =================
		private TreeNode nodeFor(IPNMLObject obj)
		{
			// The Tag keeps the source object so the event handlers can get back to the net or
			// in-page.
			TreeNode node = new TreeNode(obj.NameToDisplay());
			if (node.Text == "") 
				node.Text = "(unnamed)";
			node.Tag = obj;
			return node;
		}

		private void stopEditingTreeNodeLabel()
		{
			// EndEdit(false) ends the edit without cancelling it, so the typed text goes on to
			// tvNet_AfterLabelEdit.
			if (_nodeBeingEdited != null && _nodeBeingEdited.IsEditing)
				_nodeBeingEdited.EndEdit(false);
			_nodeBeingEdited = null;
		}

		public string TemplateFilename
		{
			get { return fTemplateFilename; }
			set 
			{ 
				if (fTemplateFilename == value)
					return;
				// A missing or unreadable file gives null; the name, the tree and the net then stay
				// as they were.
				PNMLDocument template = templateDocument(value);
				if (template == null)
					return;
				fTemplateFilename = value;
				NetWithInteractionPatterns = template;
			}
		}

		private PNMLDocument templateDocument(string filename)
		{
			// The name is resolved against the installation folder; any import exception is
			// swallowed and the method returns null.
			string fullname = Installation.FullPathToInstalledFile(filename);
			try
			{
				return PNMLIO.PNMLIO.ImportFile(fullname);
			}
			catch (System.Exception)	{}
			return null;
		}

		public IPNMLNet NetWithInteractionPatterns
		{
			get { return _net; }
			set  
			{
				IDictionary<IPNMLNet, IDictionary<PNMLInPage, IPNMLsRO<PNMLPlace>>> iPats = interactionPatternsRecursivelyIn(value);
				// A net without patterns is ignored entirely: the earlier net, the patterns and
				// the tree all stay.
				if (iPats.Count <= 0)
					return;
				_net = value;
				_interactionPatterns = iPats;
				tvInterPat.Nodes.Clear();
				foreach (KeyValuePair<IPNMLNet, IDictionary<PNMLInPage, IPNMLsRO<PNMLPlace>>> pair in iPats)
				{
					TreeNode subnetNode = nodeFor(pair.Key);
					tvInterPat.Nodes.Add(subnetNode);
					foreach (KeyValuePair<PNMLInPage, IPNMLsRO<PNMLPlace>> pair2 in pair.Value)
						subnetNode.Nodes.Add(nodeFor(pair2.Key));
				}
				// Because the tree is Sorted, subnet and in-page nodes appear ordered by their
				// text, not in scan order.
				tvInterPat.ExpandAll();
			}
		}

		private static IDictionary<IPNMLNet, IDictionary<PNMLInPage, IPNMLsRO<PNMLPlace>>> interactionPatternsRecursivelyIn(IPNMLNet net)
		{
			return interactionPatternsDirectlyIn(net.AllNets());
		}

		private static IDictionary<IPNMLNet, IDictionary<PNMLInPage, IPNMLsRO<PNMLPlace>>> interactionPatternsDirectlyIn(IPNMLsRO<IPNMLNet> nets)
		{
			IDictionary<IPNMLNet, IDictionary<PNMLInPage, IPNMLsRO<PNMLPlace>>> iPats = new Dictionary<IPNMLNet, IDictionary<PNMLInPage, IPNMLsRO<PNMLPlace>>>();
			foreach (IPNMLNet subnet in nets)
			{
				Dictionary<PNMLInPage, IPNMLsRO<PNMLPlace>> iPatsForThisSubnet = new Dictionary<PNMLInPage, IPNMLsRO<PNMLPlace>>();
				foreach (PNMLNode node in subnet.Nodes)
				{
					// Only in-pages count, and only those with interface places, so no inner
					// dictionary is ever empty.
					if (!(node is PNMLInPage))
						continue;
					PNMLInPage inPage = (PNMLInPage)node;
					IPNMLsRO<PNMLPlace> interfaces = interfacePlaces(inPage.Members);
					if (!interfaces.IsEmpty)
						iPatsForThisSubnet.Add(inPage, interfaces);
				}
				if (iPatsForThisSubnet.Count > 0)
					iPats.Add(subnet, iPatsForThisSubnet);
			}
			return iPats;
		}
		
		/// <summary>
		/// Collects the places at the boundary of an in-page. For example, an arc from member
		/// transition t to outside place p adds p, while an arc from t to member place q is
		/// skipped.
		/// </summary>
		private static IPNMLsRO<PNMLPlace> interfacePlaces(IPNMLSelectionRO sel)
		{
			PNMLs<PNMLPlace> interfacePlaces = new PNMLs<PNMLPlace>();

			IPNMLSelectionRO interPatNodes = new PNMLSelection(sel.Net);
			IPNMLSelectionRO interPat = From<PNMLNode>.Selection(sel.Nodes).Contour;
			foreach (PNMLTransPlaceArc arc in interPat.Arcs)
			{
				if (sel.Contains(arc.transNode) && sel.Contains(arc.placeNode))
					continue;
				// Arcs whose place end is not a PNMLPlace add nothing.
				PNMLPlace place = arc.placeNode as PNMLPlace;
				if (place != null)
					interfacePlaces.Add(place);
			}
			return interfacePlaces;
		}

		public void SetNameProvider(IDNamer prov)
		{
			_netNameProvider = prov;
		}
		#endregion
		
		#region ===========Event handlers ============
		private void redrawTreeview()
		{
			redrawSubtrees(tvInterPat.Nodes);
		}

		private static void redrawSubtrees(TreeNodeCollection nodes)
		{
			foreach (TreeNode node in nodes)
			{
				try
				{
					// In-page nodes carry a PNMLInPage, so the cast throws; the exception is
					// swallowed and such a node keeps its label.
					node.Text = ((IPNMLNet)node.Tag).NameToDisplay();
					redrawSubtrees(node.Nodes);
				}
				catch (System.Exception)
				{}

				// Also covers a subnet whose display name came back empty.
				if (node.Text == "") 
					node.Text = "(unnamed)";
			}
		}
		#endregion
		
		#region =======  TreeView event handlers ========
		private void tvNet_AfterSelect(object sender, TreeViewEventArgs e)
		{
			stopEditingTreeNodeLabel();
			
			foreach (TreeNode t in tvInterPat.Nodes)
				makeAllTreeNodesBlack(t);
			
			// A new underline font is made on each selection and disposed by makeAllTreeNodesBlack
			// on the next one.
			e.Node.ForeColor = Color.Red;
			e.Node.NodeFont = new Font(tvInterPat.Font, FontStyle.Underline);

			if (_nodeBeingEdited != null && _nodeBeingEdited.IsEditing)
				_nodeBeingEdited.EndEdit(false);

			if (_nodeBeingEdited != null && _nodeBeingEdited != e.Node)
			{
				if (_nodeBeingEdited.IsEditing)
					_nodeBeingEdited.EndEdit(true);
				_nodeBeingEdited = null;
			}
			// With editing allowed, selecting a node opens its label for editing at once.
			if (tvInterPat.LabelEdit)
			{
				if (!e.Node.IsEditing)
				{
					_nodeBeingEdited = e.Node;
					e.Node.BeginEdit();
				}
			}
			else
				if (e.Node.IsEditing)
			{
				e.Node.EndEdit(true);
				_nodeBeingEdited = null;
			}
			
			IPNMLNet net = e.Node.Tag as IPNMLNet;   // also works when the argument is null
			// In-page nodes fail the "as" cast, so the provider hears only about subnets.
			if (net != null && _netNameProvider != null)
				_netNameProvider.Invoke(net.Id, net.Name);
		}
		
		
		private void tvNet_AfterLabelEdit(object sender, NodeLabelEditEventArgs e)
		{
			switch (e.Label)
			{
				// A null label means the edit ended without a change; empty text and the
				// placeholder are rejected, so a net is never renamed to either.
				case null: e.CancelEdit = true; break;
				case "": e.CancelEdit = true; break;
				case "(unnamed)": e.CancelEdit = true; break;
				default:
				{
					_nodeBeingEdited = null;
					e.Node.EndEdit(false);
					if (_netNameProvider != null)
					{
						// Only a subnet node renames its net; "as" yields null for a pattern node.
						IPNMLNet net = e.Node.Tag as IPNMLNet;
						// The provider is told only when the name really changes.
						if (net != null && net.Name != e.Label)
						{
							net.Name = e.Label;
							_netNameProvider.Invoke(net.Id, e.Label);
						}
					}
					break;
				}
			}
		}

		private void tvNet_Leave(object sender, System.EventArgs e)
		{
			stopEditingTreeNodeLabel();
		}

		protected override void OnInvalidated(InvalidateEventArgs e)
		{
			// Labels are refreshed before the base call, on every invalidation of the control.
			redrawTreeview();
			base.OnInvalidated (e);
		}
		#endregion
	}
}
