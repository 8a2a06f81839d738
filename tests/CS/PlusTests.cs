using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using PNML;
using Xunit;
using YasFormsPlus;
using YasFormsPlus.UserControls;

namespace Tests.CS
{
    /// <summary>The C# part's importer, LoLA exporter, trees and property editor.</summary>
    public class PlusTests
    {
        /// <summary>Drives controls and the next file dialog as a user does.</summary>
        static class User
        {
            public static Control[] All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x))).ToArray();

            /// <summary>When a modal form that is not open yet shows, acts on its controls.</summary>
            static void OnNextModal(Action<Control[]> act)
            {
                var open = Application.OpenForms.Cast<Form>().ToList();
                var timer = new Timer { Interval = 100 };
                timer.Tick += (s, e) =>
                {
                    Form form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && f.Modal && !open.Contains(f));
                    if (form == null) return;
                    timer.Stop();
                    timer.Dispose();
                    act(All(form));
                };
                timer.Start();
            }

            /// <summary>When the next file dialog shows: types the name (unless null), picks the file type (unless
            /// null) and presses Save or Open, and OK when asked to overwrite; with cancel, presses Cancel.</summary>
            public static void AnswerFileDialog(string fileName, string fileType, bool cancel = false, bool overwrite = false) =>
                OnNextModal(controls =>
                {
                    var combos = controls.OfType<ComboBox>().ToArray();
                    if (fileType != null)
                    {
                        ComboBox types = combos.Single(c => c.Items.Cast<object>().Any(i => i.ToString().Contains("(*.")));
                        types.SelectedIndex = types.Items.Cast<object>().Select(i => i.ToString()).ToList().IndexOf(fileType);
                    }
                    if (fileName != null)
                        combos.Single(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = fileName;
                    if (overwrite)
                        OnNextModal(box => box.OfType<Button>().Single(b => b.Text == "OK").PerformClick());
                    controls.OfType<Button>().Single(b => cancel ? b.Text == "Cancel" : b.Text == "Save" || b.Text == "Open").PerformClick();
                });

            /// <summary>When the next message box shows: does first (if given), then presses the button.</summary>
            public static void AnswerMessageBox(string button, Action first = null) =>
                OnNextModal(controls => { first?.Invoke(); controls.OfType<Button>().Single(b => b.Text == button).PerformClick(); });

            /// <summary>Types a new label into the node's open label editor and ends the edit with it.</summary>
            public static void TypeLabel(TreeNode node, string label)
            {
                Assert.True(node.IsEditing);
                node.TreeView.Controls.OfType<TextBox>().Single().Text = label;
                node.EndEdit(false);
            }

            /// <summary>The tree below the node as text: "Name(Child,Child(...))".</summary>
            public static string Shape(TreeNode n) =>
                n.Text + (n.Nodes.Count == 0 ? "" : "(" + string.Join(",", n.Nodes.Cast<TreeNode>().Select(Shape)) + ")");

            public static TreeNode Find(TreeView tv, string text) =>
                Flatten(tv.Nodes).Single(n => n.Text == text);

            static IEnumerable<TreeNode> Flatten(TreeNodeCollection nodes) =>
                nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(Flatten(n.Nodes)));
        }

        static PNMLDocument TestNet() => PNMLIO.PNMLIO.ImportFile(TestFiles.DataFile("plus-net.pnml"));

        /// <summary>All nets flattened: places with their tokens, transitions, arcs between place and
        /// transition ids (a reference place counted as its place) with what they consume and produce.</summary>
        static string[] Flat(PNMLDocument doc)
        {
            var result = new List<string>();
            foreach (IPNMLNet net in doc.AllNets())
            {
                foreach (PNMLNode node in net.Nodes)
                {
                    if (node is PNMLPlace place) result.Add("place " + place.Id + " " + place.Marking.Count);
                    if (node is PNMLTransition) result.Add("transition " + node.Id);
                }
                foreach (PNMLArc arc in net.ContentAsSelection.Arcs)
                {
                    string End(PNMLNode n) => n is PNMLRefOrPlace p ? p.MyPlace.Id : n.Id;
                    result.Add(End(arc.sourceNode) + "->" + End(arc.targetNode) + " " + arc.NrTokensConsumed + "/" + arc.NrTokensProduced);
                }
            }
            result.Sort(StringComparer.Ordinal);
            return result.ToArray();
        }

        [Fact]
        public void ImporterOpensLolaThroughItsDialogAndPnmlDirectly()
        {
            var importer = new YasFormsPlus.PNMLImporter();
            // An existing file is opened without the dialog, also on the first call: a needless dialog is cancelled.
            string pnmlPath = TestFiles.DataFile("plus-net.pnml");
            User.AnswerFileDialog(null, null, cancel: true);
            PNMLDocument pnml = importer.Open(pnmlPath, false, false);
            Assert.Equal(pnmlPath, pnml?.FilePath);
            Assert.Equal(new[] { "top", "A", "B", "C" }, pnml.AllNets().Select(n => n.Id));

            // Asked for, the dialog shows, prefilled with the name: cancelled it gives null, else the user presses Open.
            string lolaPath = TestFiles.DataFile("plus-net.lola");
            Assert.True(File.Exists(lolaPath)); // else the dialog would wait on its own "does not exist" box
            Assert.Null(importer.Open(lolaPath, true, false));
            User.AnswerFileDialog(null, null);
            PNMLDocument lola = importer.Open(lolaPath, true, false);
            Assert.Equal(new[] { "go->done 0/1", "place done 0", "place start 1", "start->go 1/0", "transition go" }, Flat(lola));
            // The file is closed again.
            using (new FileStream(lolaPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }

            // Invalid contents: the user mends the file and presses Retry, which reads it again.
            string bad = Path.Combine(Path.GetTempPath(), "plus-bad-" + Guid.NewGuid().ToString("N") + ".lola");
            File.WriteAllText(bad, "PLACE");
            User.AnswerMessageBox("Retry", () => File.Copy(lolaPath, bad, true));
            Assert.Equal(Flat(lola), Flat(importer.Open(bad, false, false)));
            File.Delete(bad);
        }

        [Fact]
        public void ExporterWritesLolaThroughTheManagedFilterDialog()
        {
            PNMLDocument doc = TestNet();
            var exporter = new PNMLExporter();
            string path = Path.Combine(Path.GetTempPath(), "plus-export-" + Guid.NewGuid().ToString("N"));
            // The whole document is written, also when a subnet is shown; the dialog adds the entry's extension.
            // An older, longer file is overwritten as a whole.
            File.WriteAllText(path + ".lola", "{ an older export }" + new string(' ', 2000) + "PLACE old;");
            User.AnswerFileDialog(path, "LoLA net (*.lola)", overwrite: true);
            Assert.True(exporter.Save(new PNMLSelection(doc.NetByID("A"))));
            PNMLDocument back;
            using (var reader = new StreamReader(path + ".lola"))
                back = PNML2Lola.IO.ImportLola(reader);
            File.Delete(path + ".lola");
            Assert.Equal(Flat(doc), Flat(back));

            User.AnswerFileDialog(null, null, cancel: true);
            Assert.False(exporter.Save(new PNMLSelection(doc)));

            // A second entry with the same extension: the chosen entry's processor gets its type name, and
            // its False is the result.
            string called = null;
            exporter.AddProcessor("LoLA copy", (name, file) => { called = name + " " + file; return false; }, "lola");
            User.AnswerFileDialog(path, "LoLA copy (*.lola)");
            Assert.False(exporter.Save(new PNMLSelection(doc)));
            Assert.Equal("LoLA copy " + path + ".lola", called);
            Assert.False(File.Exists(path + ".lola"));
        }

        [Fact]
        public void NetTreeShowsTheHierarchyAndReportsAnotherPage()
        {
            PNMLDocument doc = TestNet();
            using (var form = new Form())
            {
                var tree = new NetTree();
                form.Controls.Add(tree);
                form.Show();
                var picked = new List<string>();
                tree.SetNetSelector(id => picked.Add(id));
                tree.SetNet(doc.NetByID("B"));
                TreeView tv = User.All(tree).OfType<TreeView>().Single();
                Assert.Equal("Top(Alpha(Beta),Gamma)", User.Shape(tv.Nodes[0]));
                Assert.Equal("Beta", tv.SelectedNode.Text);
                Assert.Empty(picked);

                var selected = new List<string>();
                tv.AfterSelect += (s, e) => selected.Add(e.Node.Text);
                TreeNode gamma = User.Find(tv, "Gamma");
                tv.SelectedNode = gamma;
                Assert.Equal(new[] { "C" }, picked);
                Assert.Equal(new[] { "Gamma" }, selected);
                Assert.Equal(Color.Red, gamma.ForeColor);
                Assert.Equal(Color.Black, User.Find(tv, "Beta").ForeColor);
            }
        }

        class DraggableNetTreeView : YasFormsPlus.NetTreeView
        {
            public void Drag(TreeNode node) => OnItemDrag(new ItemDragEventArgs(MouseButtons.Left, node));
        }

        [Fact]
        public void DraggingAPagePutsItsNetAsPnml()
        {
            PNMLDocument doc = TestNet();
            using (var form = new Form())
            {
                var tree = new DraggableNetTreeView();
                form.Controls.Add(tree);
                form.Show();
                var dragged = new List<IPNMLNet>();
                // A converter giving null puts nothing on a drag, so no drag loop starts here.
                tree.SetDocumentConverter(net => { dragged.Add(net); return null; });
                tree.SetNet(doc);
                tree.Drag(User.Find(tree, "Alpha"));
                tree.Drag(User.Find(tree, "Top"));
                Assert.Equal(new IPNMLNet[] { doc.NetByID("A"), doc }, dragged);
            }
            // What the default converter puts on the drag: the net's content, pages with their subnets.
            var data = YasFormsLite.CopyPaste.PNMLDataObject(doc.ContentAsSelection.AsDocument);
            PNMLDocument copy = YasFormsLite.CopyPaste.PNMLDocFromDataObject(data);
            string Ids(PNMLDocument d) => string.Join(" ", d.AllNets().SelectMany(n => n.Nodes).Select(n => n.Id));
            Assert.Equal(Ids(doc), Ids(copy));
        }

        [Fact]
        public void InterPatTreeListsInPagesWithInterfacePlacesAndRenames()
        {
            PNMLDocument doc;
            using (var form = new Form())
            {
                var view = new InterPatTreeView();
                form.Controls.Add(view);
                form.Show();
                var named = new List<string>();
                view.SetNameProvider((id, name) => named.Add(id + "=" + name));
                view.TemplateFilename = TestFiles.DataFile("plus-net.pnml");
                doc = view.NetWithInteractionPatterns.Document;
                TreeView tv = User.All(view).OfType<TreeView>().Single();
                Assert.Equal(new[] { "Alpha(pattern2)", "Top(pattern)" }, tv.Nodes.Cast<TreeNode>().Select(User.Shape));

                // A template that cannot be read changes nothing.
                view.TemplateFilename = TestFiles.DataFile("missing.pnml");
                Assert.Equal(TestFiles.DataFile("plus-net.pnml"), view.TemplateFilename);
                Assert.Same(doc, view.NetWithInteractionPatterns.Document);
                Assert.Equal(new[] { "Alpha(pattern2)", "Top(pattern)" }, tv.Nodes.Cast<TreeNode>().Select(User.Shape));

                // Selecting a subnet reports it and opens its label for editing; the typed name renames it.
                TreeNode alpha = User.Find(tv, "Alpha");
                tv.SelectedNode = alpha;
                Assert.Equal(new[] { "A=Alpha" }, named);
                User.TypeLabel(alpha, "Renamed");
                Assert.Equal("Renamed", doc.NetByID("A").Name);
                Assert.Equal("A=Renamed", named.Last());

                // A pattern node's edit renames no net and tells the provider nothing.
                TreeNode pattern = User.Find(tv, "pattern");
                tv.SelectedNode = pattern;
                User.TypeLabel(pattern, "Other");
                Assert.Equal("A=Renamed", named.Last());
            }
        }

        [Fact]
        public void PropertyEditorWritesTheEditedNameToTheElement()
        {
            PNMLDocument doc = TestNet();
            PNMLNode place = doc.ContentAsSelection.Nodes.Single(n => n.Id == "p1");
            using (var form = new Form())
            {
                var editor = new PropertyEditor();
                form.Controls.Add(editor);
                form.Show();
                editor.SelectedObject = place;
                PropertyGrid grid = User.All(editor).OfType<PropertyGrid>().Single();
                GridItem root = grid.SelectedGridItem;
                while (root.Parent != null) root = root.Parent;
                IEnumerable<GridItem> Items(GridItem g) => g.GridItems.Cast<GridItem>().SelectMany(i => new[] { i }.Concat(Items(i)));
                GridItem name = Items(root).Single(i => i.Label == "Name");
                Assert.Equal("in", name.Value);
                Assert.True(Items(root).Single(i => i.Label == "Id").PropertyDescriptor.IsReadOnly);
                grid.SelectedGridItem = name;
                name.PropertyDescriptor.SetValue(grid.SelectedObject, "start");
                Assert.Equal("start", place.Name);
                Assert.Same(place, editor.SelectedObject);
            }
        }
    }
}
