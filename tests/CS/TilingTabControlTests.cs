/*
 * Tests for TilingTabControl that add labels as tabs, then split, move and delete them, checking
 * which panes remain and the tab texts in each. A recursive helper flattens nested panes so the
 * assertions can count them.
 */
using System.Linq;
using System.Windows.Forms;
using Xunit;
using YasFormsPlus.UserControls;

namespace Tests.CS
{
    /// <summary>Tabs that split, move and close.</summary>
    public class TilingTabControlTests
    {
        /// <summary>
        /// Recurses into nested TilingTabControl children, so a split layout yields one entry per
        /// pane.
        /// </summary>
        static TabControl[] Panes(Control c) =>
            c.Controls.OfType<TabControl>().Concat(c.Controls.OfType<TilingTabControl>().SelectMany(Panes)).ToArray();

        [Fact]
        public void TabsSplitMoveAndClose()
        {
            using (var form = new Form())
            {
                var ttc = new TilingTabControl();
                form.Controls.Add(ttc);
                form.Show();
                foreach (var name in new[] { "a", "b", "c" })
                    ttc.Add(new Label { Text = name });
                Assert.Equal(new[] { "a", "b", "c" }, Panes(ttc).Single().TabPages.Cast<TabPage>().Select(p => p.Text));

                // Expected outcome: c goes to its own pane while a and b stay together.
                ttc.Split(false);
                var panes = Panes(ttc);
                Assert.Equal(2, panes.Length);
                Assert.Equal(new[] { "a", "b" }, panes.Single(p => p.TabPages.Count == 2).TabPages.Cast<TabPage>().Select(p => p.Text));
                Assert.Equal("c", panes.Single(p => p.TabPages.Count == 1).TabPages[0].Text);

                // Moving c back leaves one pane again, with the order a, b, c restored.
                ttc.MoveByOne(false);
                panes = Panes(ttc);
                Assert.Single(panes);
                Assert.Equal(new[] { "a", "b", "c" }, panes[0].TabPages.Cast<TabPage>().Select(p => p.Text));

                // The assertion shows that c is the tab removed.
                ttc.Delete();
                Assert.Equal(new[] { "a", "b" }, Panes(ttc).Single().TabPages.Cast<TabPage>().Select(p => p.Text));
            }
        }

        [Fact]
        public void TheFirstTabCannotBeSplitOff()
        {
            var ttc = new TilingTabControl();
            ttc.Add(new Label { Text = "only" });
            // With a lone tab, the split is expected to leave the single pane unchanged.
            ttc.Split(true);
            Assert.Single(Panes(ttc));
        }
    }
}
