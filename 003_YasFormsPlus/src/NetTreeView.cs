/*
 * Shows a PNML document's nets as a tree, with one node per net and each subnet nested under its
 * parent, and keeps a two-way map between nodes and nets. SetNet rebuilds both the tree and the
 * map from the net's whole document. Selecting a node marks it red and underlined, and a change of
 * selection passes its net's id to the command given to SetNetSelector. Dragging a node offers its
 * net as a copy, turned into a document by the configured converter. Label edits are always
 * cancelled.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using BaseControls;
using PNML;
using PNML.Collections;
using PNMLImaging;
using PNMLUtilities;
using YasFormsLite;

namespace YasFormsPlus 
{
	public class NetTreeView : TreeView
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Maps each tree node to its net and back; SetNet swaps in a fresh map, so nodes of an
		/// earlier tree no longer resolve.
		/// </summary>
		private PNMLBijection<TreeNode, IPNMLNet> _node2Net
         = new PNMLBijection<TreeNode, IPNMLNet>();
		private PNMLConverter<IPNMLNet, PNMLDocument> _net2doc
			= new PNMLConverter<IPNMLNet, PNMLDocument>(defaultNetToDoc);

		private Command _idProvider = null;
		private TreeNode _selectedNode = null;
		private Font _deselectedFont = null;
		private Font _selectedFont = null;

		#region constructors and class logistics
        public NetTreeView()
		{
            InitializeComponent();
		}
        
        public void SetNetSelector(Command prov)
        {
            _idProvider = prov;
        }

        public void SetNet(IPNMLNet net)
        {
            BeginUpdate();
            
            _node2Net = new PNMLBijection<TreeNode, IPNMLNet>();
            
            this.Nodes.Clear();
            
            // Starts at the document's root net rather than at net, so the whole document is
            // shown; net is then looked up in the map to select its node.
            this.Nodes.Add(recAddPages(net.Document));

            ExpandAll();
            
            SelectedNode = _node2Net.Original(net);
            
            EndUpdate();
            
        }

        public void SetDocumentConverter(PNMLConverter<IPNMLNet, PNMLDocument> net2doc)
        {
        	// A null converter restores the default, so _net2doc is never null.
        	_net2doc = net2doc == null ? new PNMLConverter<IPNMLNet, PNMLDocument>(defaultNetToDoc) : net2doc;
        }

		#region private stuff

		private TreeNode recAddPages(IPNMLNet net)
		{
			TreeNode result = new TreeNode(PNMLImaging.Features.NameToDisplay(net));
			result.ToolTipText = result.Text;
			_node2Net.SetOf(result, net);
			if (result.Text=="") 
			{
				result.Text = "(unnamed)";
			}
			
			result.ToolTipText = result.Text;

			foreach (IPNMLSubnetContainer page in net.PortsThenPages)
			{
				result.Nodes.Add(recAddPages(page.Subnet));
			}

			return result;
		}

		private void getNodeFonts()
		{
			// Without a parent there is no font to copy, so the fonts stay null and
			// markSelectedness does nothing, retrying on its next call.
			if (Parent != null)
			{
				_deselectedFont = Parent.Font;
				_selectedFont = new Font(_deselectedFont, FontStyle.Underline);
			}
		}

		private void markSelectedness()
		{
			if (_deselectedFont == null) getNodeFonts();
			if (_deselectedFont != null)
			{
				if (_selectedNode.IsSelected)
				{
					_selectedNode.ForeColor = Color.Red;
					_selectedNode.NodeFont = _selectedFont;
				}
				else
				{
					_selectedNode.ForeColor = Color.Black;
					_selectedNode.NodeFont = _deselectedFont;
				}
			}
		}

		private static PNMLDocument defaultNetToDoc(IPNMLNet net)
		{
			return net.ContentAsSelection.AsDocument;
		}
		#endregion

		#endregion

		#region tree functionalities

		protected override void OnItemDrag(ItemDragEventArgs e)
		{
			base.OnItemDrag(e);
			TreeNode node = e.Item as TreeNode;
			if (node == null) return;
			// Each check below ends the drag quietly, whether the node is unmapped or the
			// converter yields no document.
			IPNMLNet net = _node2Net.Of(node);
			if (net == null) return;
			PNMLDocument netdoc = _net2doc(net);
			if (netdoc == null) return;
			DoDragDrop(CopyPaste.PNMLDataObject(netdoc), DragDropEffects.Copy);
		}

		protected override void OnBeforeLabelEdit(NodeLabelEditEventArgs e)
		{
			e.CancelEdit = true;
		}

		protected override void OnAfterLabelEdit(NodeLabelEditEventArgs e)
		{
			e.CancelEdit = true;
		}

		protected override void OnAfterSelect(TreeViewEventArgs e)
		{
			base.OnAfterSelect(e);
			// The first selection is only styled; the net's id goes to the selector only when the
			// selection moves from one node to another.
			if (_selectedNode == null) 
			{
				_selectedNode = e.Node;
				markSelectedness();
			}
			else if (_selectedNode != e.Node) 
			{
				// Restyles the old node first, which is no longer selected and so returns to black
				// and the parent font, then styles the new one.
				markSelectedness();
				_selectedNode = e.Node;
				markSelectedness();
				IPNMLNet net = _node2Net.Of(e.Node);
				if (!(net == null || _idProvider == null || _selectedNode == null))
					_idProvider(net.Id);
		    }

		}

		protected override void Dispose( bool disposing )
		{
			if( disposing && components != null)
			{
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}
		#endregion
	}
}
