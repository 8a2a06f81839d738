using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using PNML;
using PNML2VDX;
using Xunit;

namespace Tests.CS
{
    /// <summary>BPMN import, EPS and Visio export through the components of 003.</summary>
    public class FormatTests
    {
        static Control[] All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x))).ToArray();

        /// <summary>Answers the next modal dialog as a user does: a file dialog gets a name, a file type
        /// (when given) and its OK button; a message box is closed and its caption handed to seen.
        /// A dialog still open a second after its answer is answered again (a busy machine may show it
        /// late). Dispose ends the answering.</summary>
        static IDisposable Answer(string fileName, string fileType, Action<string> seen = null)
        {
            var timer = new Timer { Interval = 100 };
            Form answered = null;
            int waited = 0;
            timer.Tick += (s, e) =>
            {
                // A message box is the modal form without a file name box.
                Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && f.Modal
                    && (seen == null) == All(f).OfType<ComboBox>().Any());
                if (dialog == null) return;
                // Give an answered dialog a second to close before answering it again.
                if (dialog == answered && ++waited < 10) return;
                answered = dialog;
                waited = 0;
                if (seen != null) { seen(dialog.Text); dialog.Close(); return; }
                var combos = All(dialog).OfType<ComboBox>().ToArray();
                if (fileType != null)
                {
                    var types = combos.Single(c => c.Items.Cast<object>().Any(i => i.ToString().Contains("(*.")));
                    types.SelectedIndex = types.Items.Cast<object>().Select(i => i.ToString()).ToList().IndexOf(fileType);
                }
                combos.Single(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = fileName;
                All(dialog).OfType<Button>().Single(b => b.Text == "Open" || b.Text == "Save").PerformClick();
            };
            timer.Start();
            return timer;
        }

        /// <summary>An empty scratch folder.</summary>
        static string NewDir(string name)
        {
            string dir = Path.Combine(Path.GetTempPath(), "fmt-tests", name);
            if (Directory.Exists(dir)) Directory.Delete(dir, true);
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>Hides an installed data folder beside the tests while action runs.</summary>
        static void WithoutInstalled(string folder, Action action)
        {
            string dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder);
            Directory.Move(dir, dir + ".hidden");
            try { action(); }
            finally { Directory.Move(dir + ".hidden", dir); }
        }

        /// <summary>Exports as a host does: Save with the net in view, the user picking path and file type.</summary>
        static bool SaveAs(PNMLNet net, string path, string fileType)
        {
            using (Answer(path, fileType))
                return new YasFormsPlus.PNMLImageExporter().Save(net.ContentAsSelection, false);
        }

        [Fact]
        public void BpmnFileImportsAsTransitionsPlacesAndXor()
        {
            string path = TestFiles.DataFile("fmt-order.bpmn");
            PNMLDocument doc;
            using (Answer(path, null))
                doc = new YasFormsPlus.PNMLImporter().Open(path, false, false);

            Assert.Equal(new[] { "start", "check", "ok", "ship", "end" }, doc.AllTransitions.Select(t => t.Id));
            Assert.Equal(new[] { "ok" }, doc.AllTransitions.Where(t => t.IsXor).Select(t => t.Id));
            var places = doc.Nodes.OfType<PNMLPlace>().ToArray();
            Assert.Equal(new[] { "f1", "f2", "f3", "f4", "f5" }, places.Select(p => p.Id));
            // Each sequence flow's place lies between its two ends.
            Assert.Equal(new[] { "ok" }, places[2].Preset.Select(t => t.Id));
            Assert.Equal(new[] { "ship" }, places[2].Postset.Select(t => t.Id));
            Assert.Equal("yes", places[2].Name);
            Assert.True(doc.AllTransitions.First().IsEmitter);
            Assert.True(doc.AllTransitions.Last().IsCollector);
            // Diagram bounds give centres; the place of a flow between two shown ends lies midway.
            Assert.Equal(new System.Drawing.Point(250, 118), doc.AllTransitions.ElementAt(1).Center);
            Assert.Equal(new System.Drawing.Point(184, 118), places[0].Center);
        }

        [Fact]
        public void TranslatorNeedsItsInstalledStylesheet()
        {
            WithoutInstalled("BPMN2PNML", () => Assert.ThrowsAny<Exception>(() => new BPMN2PNML.Translator()));
        }

        [Fact]
        public void ImageExporterWritesEpsOfTheView()
        {
            PNMLDocument doc = PNMLIO.PNMLIO.ImportFile(TestFiles.DataFile("fmt-nested.pnml"));
            string path = Path.Combine(NewDir("eps"), "view.eps");
            Assert.True(SaveAs(doc, path, "Encapsulated PostScript (color) (*.eps)"));

            var size = PNMLImaging.Imager.BitmapWithNet(doc, false, 1f).Size;
            string[] lines = File.ReadAllLines(path);
            Assert.Equal("%!PS-Adobe-3.0 EPSF-3.0", lines[0]);
            Assert.Contains($"%%BoundingBox: 0 0 {size.Width} {size.Height}", lines);
            Assert.Contains(lines, l => l.EndsWith("false 3 colorimage"));
            // Every pixel as three hex bytes.
            Assert.Equal(size.Width * size.Height * 6, lines.Where(l => l.Length > 0 && l.All(Uri.IsHexDigit)).Sum(l => l.Length));
        }

        [Fact]
        public void ImageExporterWritesVdxWithAPagePerNetAndAShapePerNode()
        {
            PNMLDocument doc = PNMLIO.PNMLIO.ImportFile(TestFiles.DataFile("fmt-nested.pnml"));
            var nets = doc.AllNets().Cast<PNMLNet>().ToArray();
            foreach (var (type, ns) in new[] { ("Visio 2002 document (*.vdx)", "urn:schemas-microsoft-com:office:visio"),
                                               ("Visio 2003 document (*.vdx)", "http://schemas.microsoft.com/visio/2003/core") })
            {
                string path = Path.Combine(NewDir("vdx"), "view.vdx");
                Assert.True(SaveAs(doc.NetByID("sub"), path, type));

                XElement root = XDocument.Load(path).Root;
                XNamespace v = ns;
                Assert.Equal(v + "VisioDocument", root.Name);
                var pages = root.Element(v + "Pages").Elements(v + "Page").ToArray();
                // The whole document, not only the net in view.
                Assert.Equal(nets.Select(n => n.Name), pages.Select(p => (string)p.Attribute("NameU")));
                for (int i = 0; i < nets.Length; i++)
                {
                    var shapes = pages[i].Element(v + "Shapes").Elements(v + "Shape").ToArray();
                    var nodes = nets[i].Nodes.ToArray();
                    Assert.Equal(nodes.Select(n => n.Name), shapes.Take(nodes.Length).Select(s => (string)s.Element(v + "Text")));
                    // Then one line per arc, with an arrow.
                    Assert.Equal(nets[i].ContentAsSelection.Arcs.Count(), shapes.Skip(nodes.Length).Count(s => s.Element(v + "Line") != null));
                    Assert.Equal(nodes.Length + nets[i].ContentAsSelection.Arcs.Count(), shapes.Length);
                }
            }
        }

        [Fact]
        public void MissingOrInvalidVisioTemplateIsReportedNotThrown()
        {
            PNMLDocument doc = PNMLIO.PNMLIO.ImportFile(TestFiles.DataFile("fmt-nested.pnml"));
            string path = Path.Combine(NewDir("missing"), "view.vdx");
            string caption = null;
            WithoutInstalled("Visio", () =>
            {
                // The save dialog first, then the component's own message box.
                using (Answer(null, null, c => caption = c))
                    Assert.False(SaveAs(doc, path, "Visio 2003 document (*.vdx)"));
            });
            Assert.Equal("Error", caption);
            Assert.False(File.Exists(path));
            // A file that is no Visio document gives the exception the component reports.
            Assert.Throws<PNML2VDXException>(() => new VDXExporter(TestFiles.DataFile("fmt-order.bpmn")));
        }
    }
}
