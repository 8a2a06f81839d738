using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using BPMN2PNML;
using PNMLIO;
using PNML2Lola;
using PNMLUtilities;
using PNML;
using System.Xml;

namespace YasFormsPlus
{
	/// <summary>
	/// Summary description for PNMLImporter.
	/// </summary>
	public class PNMLImporter : System.ComponentModel.Component
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components;
		private System.Windows.Forms.OpenFileDialog ofdPnml;

		/// <summary>
		/// Adding the component to the container makes it disposed together with that container.
		/// </summary>
		public PNMLImporter(System.ComponentModel.IContainer Container) : this() {
			Container.Add(this);
		}		
		public PNMLImporter()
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
				if (components != null) 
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
			this.ofdPnml = new System.Windows.Forms.OpenFileDialog();
			this.ofdPnml.Filter = "Ixdavel IP BPMN (*.bpmn)|*.bpmn|LOLA nets (*.lola)|*.lola|All files|*.*";
		}
		#endregion

		/// <summary>
		/// This instance is shared by all importers and created on first use. After a failed
		/// creation it stays null, so each later access tries again and repeats the warning.
		/// </summary>
		private static PNMLUtilities.IXMLFilter _bpmn2pnmlTranslator = null;

		private static IXMLFilter bpmn2pnmlTranslator
		{
			get
			{
				if (_bpmn2pnmlTranslator == null) 
				{ 
					try
					{
						_bpmn2pnmlTranslator = new Translator();
					} 
					catch (Exception) 
					{
						MessageBox.Show("Warning: due to an installation problem, BPMN import will not be available.", "Installation error", MessageBoxButtons.OK);
						_bpmn2pnmlTranslator = null;
					}
				}
				return _bpmn2pnmlTranslator;
			}
		}

		private static bool canImportBPMN
		{
			get
			{
				return bpmn2pnmlTranslator != null;
			}
		}

		public PNMLDocument Open(string filename, bool alwaysAskFilename, bool retryOnFailure) 
		{
			while (true) 
			{ 
				// Without alwaysAskFilename the dialog is shown only when no existing file is named.
				if (alwaysAskFilename || !File.Exists(filename))
				{
					// A non-empty name only prefills the dialog; the user can still choose another
					// file.
					if (filename != "") 
					{
						ofdPnml.FileName = filename;
					}
					if (ofdPnml.ShowDialog() != DialogResult.OK) 
					{
						return null; // typically the case when the user cancels this dialog.
					}
					filename = ofdPnml.FileName;
				}

				PNMLDocument result = openOnce(filename);

				if (result != null || !retryOnFailure) 
				{
					return result;
				}
				DialogResult retryQuestionResult
					= MessageBox.Show("The document could not be read.  Perhaps it is not readable, has invalid contents, or is in an unsupported format.", 
						"Opening " + filename + "...", 
						MessageBoxButtons.RetryCancel);
				if (retryQuestionResult == DialogResult.Cancel) 
				{
					return null;
				}
				// After a failure the dialog is forced, so Retry lets the user choose a file
				// instead of rereading the same one.
				alwaysAskFilename = true;
				// loop again...
			}
		}

		private PNMLDocument openOnce(string filename)
		{
			// A missing file or an empty name returns null without a message; the caller decides
			// whether to prompt.
			if (filename == "" || !File.Exists(filename))
			{
				return null;
			}
			try 
			{
				PNMLDocument result;
				// Extensions are matched without regard to case, so ".PNML" is also read as PNML.
				switch (Path.GetExtension(filename).ToLower())
				{
					case ".bpmn":    
					case ".bpm":     if (canImportBPMN) 
									 {
										XmlTextReader BPMNReader = PNMLIO.PNMLIO.XmlFileReader(filename, true);
										result = PNMLIO.PNMLIO.Import(bpmn2pnmlTranslator.Translate(BPMNReader), null);
										return result;
									 } 
									 else 
									 {
										// Without a translator, BPMN files fall through to the
										// import-failed prompt below.
										break; 
									 }
					case ".lola":    using (TextReader TR = new StreamReader(filename))
									 {
										result = PNML2Lola.IO.ImportLola(TR);
									 }
									 return result;
					case ".pnml":
					case ".epnml": 	 result = PNMLIO.PNMLIO.ImportFile(filename);
									 return result;
					// An unsupported extension returns null silently and shows no import prompt
					// here.
					default:         return null;
				} 
			} 
			catch (Exception) { }
			DialogResult retryQuestionResult
				= MessageBox.Show("The document could not be imported.  Perhaps it is not readable or has invalid contents.", 
									"Opening " + filename + "...", 
									MessageBoxButtons.RetryCancel);
			if (retryQuestionResult == DialogResult.Cancel) 
			{
				return null;
			}
			// Retry reads the file again, for instance after the user has mended it.
			return openOnce(filename);

		}
		
	}//end of class PNMLImporter
}//end of namespace YasFormsPlus
