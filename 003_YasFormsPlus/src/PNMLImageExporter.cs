/*
 * Extends the image export dialog with Encapsulated PostScript and two Visio VDX formats for the
 * current selection. Each format is registered as a file processor; the two VDX entries share the
 * vdx extension and differ only in which installed template they load. EPS export renders the
 * selection's net to a bitmap and writes it into the chosen file, while VDX export loads the
 * selection's document into an exporter built from the template. The processors report failures
 * they show to the user by returning false.
 */
using System.IO;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using BaseControls;
using PNML;
using PNMLImaging;
using PNML2VDX;
using YasFormsLite;
using NBmEps;

namespace YasFormsPlus 
{
	/// <summary>
	/// Image exporter that adds EPS and Visio export formats.
	/// </summary>
	public class PNMLImageExporter : PNMLImageExporterLite
	{
        private const string visio2002TemplateRelPathName = "Visio\\2002.vdx";
        private const string visio2003TemplateRelPathName = "Visio\\2003.vdx";

		#region constructors and class logistics
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components;
		public PNMLImageExporter(IContainer Container)
		{
			Container.Add(this);
			InitializeComponent();
			myInitialize();
		}

		public PNMLImageExporter()
		{
			InitializeComponent();
			myInitialize();
		}
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if(disposing)
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			new System.ComponentModel.ComponentResourceManager(typeof(PNMLImageExporter));
		}
		#endregion

			
		private void myInitialize()
		{
			FileDialogWithManagedFilter.FileProcessor saveAsEps = 
				new FileDialogWithManagedFilter.FileProcessor(this.saveCurrentViewAsEps);
			FileDialogWithManagedFilter.FileProcessor saveAsVdx =
				new FileDialogWithManagedFilter.FileProcessor(delegate (string fileTypeName, string path) { return saveAsVDX(path, false); });
			FileDialogWithManagedFilter.FileProcessor saveAsVdx2003 =
				new FileDialogWithManagedFilter.FileProcessor(delegate(string fileTypeName, string path) { return saveAsVDX(path, true); } );
			this.AddProcessor("Encapsulated PostScript", saveAsEps, "eps");
			this.AddProcessor("Visio 2002 document", saveAsVdx, "vdx");
			this.AddProcessor("Visio 2003 document", saveAsVdx2003, "vdx");
		}
		
		private static string visioTemplateFullPathName(bool use2003)
		{
			string relPathName;
			if (use2003) relPathName = visio2003TemplateRelPathName; else relPathName = visio2002TemplateRelPathName;
			string fullPathName;
			fullPathName = PNMLUtilities.Installation.FullPathToInstalledFile(relPathName);
			// An empty string means not found, so the lookup is retried one directory up, e.g.
			// Visio\2003.vdx and then ..\Visio\2003.vdx; an empty result from the retry is
			// returned as is.
			if (fullPathName != "") return fullPathName;
			return PNMLUtilities.Installation.FullPathToInstalledFile("..\\" + relPathName);
		}

		private bool saveAsVDX(string fileName, bool use2003)
		{
			// A missing template is reported before any export starts; only PNML2VDXException is
			// caught below, and other exceptions propagate to the caller.
			try
			{
				string templateFpn = visioTemplateFullPathName(use2003);
				if (templateFpn == "")
				{
					MessageBox.Show("Installation problem: cannot find or open the template Visio document.", "Error",
						MessageBoxButtons.OK, MessageBoxIcon.Error);
					return false;
				}

				VDXExporter exporter = new VDXExporter(templateFpn);
				if (exporter == null)
				{
					MessageBox.Show("Installation problem: invalid template Visio document, '" + templateFpn + "'",
						                      "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return false;
				}
				exporter.Load(this.Selection.Net.Document);
				exporter.Export(fileName);
			}
			catch (PNML2VDXException x)
			{
				MessageBox.Show(x.Message, "Cannot export this document to Visio VDX format", MessageBoxButtons.OK);
				return false;
			}
			return true;
		}
		
		private bool saveCurrentViewAsEps(string fileTypeName, string filePath)
		{
			FileStream fs;
			try
			{
				// The file is opened before rendering, so an unwritable path fails at once with a
				// message and no image is built.
				fs = new FileStream(filePath, FileMode.Create);
			}
			catch 
			{
				MessageBox.Show("Cannot write to file " + filePath, "Error saving image", MessageBoxButtons.OK );
				return false;
			}
			try
			{
				// The bitmap is disposed after writing, and the finally block closes the file
				// whether the export succeeds or fails.
				using (Bitmap bmp = Imager.BitmapWithNet(this.Selection.Net, this.AsUmlAd, this.Scale))
					BitmapExporter.ToEPS(bmp, fs, true);
			}
			catch(BitmapExporterException x)
			{
				MessageBox.Show("export failed: " + x.Message, "Exporting to Encapsulated PostScript ...");
				return false;
			}
			finally
			{
				fs.Close();
			}
			return true;
		}
	}
}
