/*
 * Save dialog that offers the LoLA net format for a PNML selection. Save stores the selection and
 * runs the dialog from the document's file path. When the LoLA type is chosen, saveAsLola writes
 * the stored selection's document to the chosen file.
 */
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;
using BaseControls;
using PNML;
using PNML2Lola;

namespace YasFormsPlus 
{
	public class PNMLExporter : SaveFileDialogWithManagedFilter
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private IContainer components;
		/// <summary>
		/// Replaced by each Save before the dialog runs, so the processor writes the selection
		/// passed to the latest Save.
		/// </summary>
		private IPNMLSelectionRO _sel = new PNMLSelection(new PNMLDocument());

		public PNMLExporter()
		{
			InitializeComponent();
			myInitialize();
		}

		public PNMLExporter(IContainer container)
		{
			container.Add(this);
			InitializeComponent();
			myInitialize();
		}

		private void myInitialize()
		{
			this.AddProcessor("LoLA net", new FileProcessor(saveAsLola), "lola");
		}
		
		public bool Save(IPNMLSelectionRO sel)
		{
			_sel = sel;
			return Run(_sel.Net.Document.FilePath);
		}

		public bool saveAsLola(string fileTypeName, string filePath)
		{
			// FileMode.Create replaces any existing file at that path.
			IO.ExportToLola(_sel.Net.Document, new StreamWriter(new FileStream(filePath, FileMode.Create)));
			return true;		
		}
		
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
			{
				components.Dispose();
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
			this.components = new System.ComponentModel.Container();
		}
		#endregion
	}
}
