/*
 * Plays a scripted token game on a clinic model and checks every report that watches it: the
 * general labels, the run report by case and by source and sink, resource use, fire counts and the
 * event log. The game and the reporters must be wired up before `Play`, because the counts come
 * only from events raised while the game runs. A model without a collector gets no run report. The
 * stop-condition panel keeps only one limit defined, following its radio buttons. Control helpers
 * look controls up by name and read the `DataTable` behind each grid.
 */
using System;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using BaseControls.UserControls;
using PNML;
using PNMLTokenGame;
using Xunit;
using YasFormsPlus.UserControls;

namespace Tests.CS
{
    /// <summary>Simulation counts, stop conditions and the run reports, fed
    /// by a game played through its public calls.</summary>
    public class ReportTests
    {
        static PNMLDocument Read(string name) => PNMLIO.PNMLIO.ImportFile(TestFiles.DataFile(name));

        /// <summary>
        /// Each call builds a fresh game over the document, with a timed task processor that uses
        /// the document's own transition marking.
        /// </summary>
        static PNMLGame NewGame(PNMLDocument doc) =>
            new PNMLGame(doc, new PNMLTimedTaskProcessor(doc.GameState.TransitionMarking));

        /// <summary>
        /// `Single` throws when no node of that type has the name, or when more than one does.
        /// </summary>
        static T Node<T>(PNMLDocument doc, string name) where T : PNMLNode =>
            doc.Nodes.OfType<T>().Single(n => n.Name == name);

        /// <summary>
        /// `Find` searches all descendants, so the name must be unique in the whole subtree and not
        /// only among direct children.
        /// </summary>
        static Control Find(Control c, string name) => c.Controls.Find(name, true).Single();

        /// <summary>
        /// The cast needs the legacy `DataGrid` to be bound directly to a `DataTable`; any other
        /// source throws `InvalidCastException`.
        /// </summary>
        static DataTable Table(Control c, string gridName) => (DataTable)((DataGrid)Find(c, gridName)).DataSource;

        /// <summary>
        /// Only direct children are searched, so the tab must hold exactly one saving grid itself.
        /// </summary>
        static DataTable Table(Control tab) => (DataTable)tab.Controls.OfType<DataGridWithSaving>().Single().DataSource;

        /// <summary>
        /// Values come back in the order the columns are asked for. `Assert.Equal` on object arrays
        /// compares types too, so an int 2 does not match 2.0.
        /// </summary>
        static object[] Row(DataRow row, params string[] columns) => columns.Select(c => row[c]).ToArray();

        /// <summary>Runs act while closing any message box; gives how many were closed.</summary>
        static int ClosingMessageBoxes(Action act)
        {
            int closed = 0;
            using (var timer = new Timer { Interval = 50 })
            {
                // The timer only ticks while a message loop runs, such as the one a modal dialog
                // opens, so if act shows nothing the count stays 0. Every modal form is closed and
                // counted, not only message boxes.
                timer.Tick += (s, e) =>
                {
                    foreach (var f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToArray()) { f.Close(); closed++; }
                };
                timer.Start();
                // Leaving the `using` disposes the timer, which stops any answering after act
                // returns.
                act();
            }
            return closed;
        }

        /// <summary>Cases 2 and 3 arrive at 0 and are handled by the two clerks until 5; one leaves
        /// at 5, the other at 10. Case 4 arrives at 5 and is still being handled at 10.</summary>
        static void Play(PNMLDocument doc, PNMLGame game)
        {
            var arrive = Node<PNMLTransition>(doc, "arrive");
            var handle = Node<PNMLTransition>(doc, "handle");
            var leave = Node<PNMLTransition>(doc, "leave");
            var done = Node<PNMLPlace>(doc, "done");
            var clerk = handle.PossibleRoles.Single();
            // Starts `handle` for the case of the first consumption offered to the clerk role,
            // with that role as actor.
            Action start = () => Assert.True(game.ActivateTaskFromRole(handle, game.Consumptions(clerk).First().TokenCase, clerk));
            Action finish = () => Assert.True(game.ActivateInManualGameModePickingAnActorP(done));

            Assert.True(game.ActivateInManualGameMode(arrive, null));
            Assert.True(game.ActivateInManualGameMode(arrive, null));
            start();
            start();
            // Per the summary, time moves from 0 to 5 only here, where the handling in progress
            // ends.
            game.TryToAdvanceToNextRoledConsumption();
            finish();
            finish();
            Assert.True(game.ActivateInManualGameMode(leave, null));
            Assert.True(game.ActivateInManualGameMode(arrive, null));
            start();
            game.TryToAdvanceToNextRoledConsumption();
            Assert.True(game.ActivateInManualGameMode(leave, null));
        }

        [Fact]
        public void PlayedGameReachesEveryReport()
        {
            var doc = Read("report-clinic.pnml");
            var game = NewGame(doc);
            int halfFirings = 0;
            // Each firing counts twice, once for its consumption and once for its production. Here
            // 3 arrive × 2 + 3 handle consumptions + 2 handle productions + 2 leave × 2 = 15,
            // because case 4's handle is started but never finished.
            game.Consumed += (j, t, k) => halfFirings++;
            game.Produced += (j, t, k) => halfFirings++;
            // Subscribed before play and read after the form is gone, so it keeps its own record
            // of the cases.
            var cases = new PNMLGameReporter();
            cases.Monitor(game);
            using (var form = new Form())
            {
                var tabs = new RunReporterTabbed();
                var resources = new reportTabResources();
                var fired = new reportTransitionCount();
                var log = new SimpleLoggerTableUI();
                var runReport = new RunReporterWrapper();
                foreach (Control c in new Control[] { resources, fired, log, runReport }) tabs.Add(c);
                form.Controls.Add(tabs);
                form.Show();
                // Starting and updating show no message box.
                Assert.Equal(0, ClosingMessageBoxes(() => tabs.StartMonitoring(game)));
                Play(doc, game);
                Assert.Equal(0, ClosingMessageBoxes(tabs.UpdateReport));

                var general = Find(tabs, "reportTabGeneral");
                Assert.Equal(new[] { "10", "3", "2" },
                    new[] { "lbNow", "lbNrCasesGenerated", "lbNrCasesCompleted" }.Select(n => Find(general, n).Text));

                Assert.Equal(3, Table(runReport, "dgReportByCase").Rows.Count);
                var pair = Table(runReport, "dgReportAggregated").Rows.Cast<DataRow>().Single();
                // The 7.5 is (5 + 10) / 2: cases 2 and 3 both arrive at 0 and leave at 5 and at
                // 10.
                Assert.Equal(new object[] { "arrive", "leave", 2, 7.5 }, Row(pair, "from", "to", "# cases", "throughput time"));
                Assert.Equal("", Find(runReport, "lbWarningNoReport").Text);
                var grid = (DataGrid)Find(runReport, "dgReportByCase");
                // The column must be at least as wide as its header text drawn in the header font.
                Assert.True(grid.TableStyles[0].GridColumnStyles["throughput time"].Width
                    >= TextRenderer.MeasureText("throughput time", grid.HeaderFont).Width);

                // % busy = busy time / (elapsed time x actors): (5 + 5 + 5) / (10 x 2).
                var clerk = Table(resources).Rows.Cast<DataRow>().Single();
                Assert.Equal(new object[] { "clerk", 2, 15.0, 75.0 }, Row(clerk, "role", "# actors", "busy time", "% busy"));

                // The rows and their order are fixed: handle shows 2, its completed firings,
                // although it was started three times.
                Assert.Equal(new object[] { "arrive", 3, "handle", 2, "leave", 2 },
                    Table(fired).Rows.Cast<DataRow>().SelectMany(r => Row(r, "transition", "fired")));

                var logged = Table(log);
                Assert.Equal(15, halfFirings);
                Assert.Equal(halfFirings, logged.Rows.Count);
                // The first event is case 2's arrival; the first case number seen here is 2.
                Assert.Equal(new object[] { 0.0, "consume", "arrive", 2 }, Row(logged.Rows[0], "time", "event", "transition", "case"));
                Assert.Equal(new object[] { 10.0, "produce", "leave" }, Row(logged.Rows[14], "time", "event", "transition"));

                // A reset between runs clears the counts, also while the game is still monitored.
                tabs.Reset();
                Assert.Equal(new[] { "0", "0", "0" },
                    new[] { "lbNow", "lbNrCasesGenerated", "lbNrCasesCompleted" }.Select(n => Find(general, n).Text));
            }

            // Summed before averaging; open cases kept apart when not filtered; experimental columns.
            var summed = cases.OnlyFromEmitterToCollector().AggregatedBySourceAndSink().ToTable(false).Rows[0];
            // Without `WithTotalsAveraged` the throughput times are summed, giving 5 + 10 = 15.
            Assert.Equal(new object[] { 2, 15.0 }, Row(summed, "# cases", "throughput time"));
            var all = cases.AggregatedBySourceAndSink().WithTotalsAveraged().ToTable(true);
            // The second row is the still-open case: its sink is empty and its throughput time is
            // `DBNull` because it has no end.
            Assert.Equal(new object[] { "leave", 2, 7.5, 3.0, 5.0, "", 1, DBNull.Value, 2.0, 5.0 },
                all.Rows.Cast<DataRow>().SelectMany(r => Row(r, "to", "# cases", "throughput time", "# tasks", "work time")));
            var open = cases.ToTable(false).Rows[2];
            // Case 4 started at 5 and has no end, so its end column holds `DBNull`.
            Assert.Equal(new object[] { 4, "arrive", "", 5.0, DBNull.Value }, Row(open, "case", "from", "to", "start", "end"));
            // `OnlyComplete` drops open cases, so no row for case 4 remains.
            Assert.Empty(cases.OnlyComplete().ToTable(false).Select("case = 4"));
        }

        [Fact]
        public void ModelWithoutCollectorHasNoRunReport()
        {
            var doc = Read("report-nocollector.pnml");
            var reporter = new RunReporter();
            reporter.StartMonitoring(NewGame(doc));
            // Without a collector, `CanReport` is false as soon as monitoring starts, and the
            // warning label says so.
            Assert.False(reporter.CanReport);
            Assert.Equal("No simulation report can be shown for the present model.", Find(reporter, "lbWarningNoReport").Text);
        }

        [Fact]
        public void StopConditionsFollowPanelAndObservables()
        {
            using (var form = new Form())
            {
                var panel = new MaxSimulationCounts();
                form.Controls.Add(panel);
                form.Show();
                ((NumericUpDown)Find(panel, "nudMaxNrCasesCompleted")).Value = 7;
                var byCompleted = (RadioButton)Find(panel, "rbMaxNrCasesCompleted");
                byCompleted.Checked = true;
                Assert.True(panel.MaxNrCasesCompleted.IsDefined);
                Assert.Equal(7, panel.MaxNrCasesCompleted.Value);
                Assert.False(panel.MaxTime.IsDefined);

                // Setting the time limit through its observable checks its radio button and clears
                // the completed-cases limit.
                panel.MaxTime.Value = 12.5;
                Assert.True(((RadioButton)Find(panel, "rbMaxTime")).Checked);
                Assert.Equal("12.5", Find(panel, "nudMaxTime").Text);
                Assert.False(byCompleted.Checked);
                Assert.False(panel.MaxNrCasesCompleted.IsDefined);
            }
        }
    }
}
