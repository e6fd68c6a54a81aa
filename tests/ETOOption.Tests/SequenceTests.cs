/*
 * Tests that ETO sequence commands run through the example host in simulation and leave the
 * expected rows in data files and the log. Each test writes its command lines to a sequence file,
 * runs it, and pumps the host's message loop until the resulting data file holds an awaited line,
 * then checks the lines around it. Other tests reach the command classes directly through
 * ETOOptionInterface, using a toolbar handle and an item from GetClassItem, to check how lines are
 * parsed, rendered and destroyed. The option is installed and the default map copied in the
 * constructor before any test runs, and removed again in Dispose.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ETOHost;
using Xunit;
using static ETOOption.Tests.OptionJobTests;

namespace ETOOption.Tests
{
    /// <summary>
    /// The sequence commands, run by the example host in simulation one line at a time through
    /// ETOOptionInterface, and the data files they write. Measures are kept short through their
    /// own parameters (few readings, 0.1 s averaging, one dV/dI step per quadrant).
    /// </summary>
    public class SequenceTests : IDisposable
    {
        /// <summary>
        /// The resistance, I-V and dV/dI lines all name this map path, so the constructor must
        /// place the map here before any of them is parsed.
        /// </summary>
        private const string Map = @"C:\QdVersaLab\Electrical Transport\ETOQmapDefault.qmap";
        private const string Data = @"C:\QdVersaLab\Data\ETO\";
        /// <summary>
        /// Shared measure fields; the resistance editor string reads them back as 0.001 mA at 10 Hz
        /// averaged for 0.1 s.
        /// </summary>
        private const string Settings = " 0 0.001 10 0.1 0 1 0 0 0";
        /// <summary>
        /// Measurement rows begin with this prefix and comment rows do not, so Rows counts only
        /// readings.
        /// </summary>
        private const string Row = "0,300,";
        private const string Log = @"C:\QdVersaLab\Electrical Transport\Log Files\ETOLog.txt";
        /// <summary>
        /// Supplies the installed host and handles cleanup through its own Dispose.
        /// </summary>
        private readonly OptionJobTests option = new OptionJobTests();
        private readonly HostForm host;

        public SequenceTests()
        {
            host = option.Install();
            // The copy is taken from the test output directory on each construction.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ETOQmapDefault.qmap"), Map);
        }

        public void Dispose()
        {
            option.Dispose();
        }

        /// <summary>
        /// Returns without waiting, so a test can act on the host, for example abort a step, while
        /// the sequence is still running.
        /// </summary>
        private Task<bool> Start(params string[] lines)
        {
            File.WriteAllLines("test.seq", lines);
            return host.RunSequence("test.seq");
        }

        /// <summary>Runs the lines as a sequence file; true when every step released the holdoff in time.</summary>
        private bool Run(params string[] lines)
        {
            Task<bool> run = Start(lines);
            // Because && short-circuits, Result is read only once Pump has seen the task complete;
            // a timeout yields false without blocking on the task.
            return Pump(() => run.IsCompleted) && run.Result;
        }

        /// <summary>The data file's lines once it holds the awaited line (rows are written each second).</summary>
        private static string[] DataLines(string name, string awaited)
        {
            // The Pump result is ignored, so a missing line surfaces in the caller's asserts on
            // the returned lines rather than here.
            Pump(() => File.Exists(Data + name) && File.ReadAllLines(Data + name).Contains(awaited), 5);
            return File.ReadAllLines(Data + name);
        }

        private static int Rows(string[] lines)
        {
            return lines.Count(l => l.StartsWith(Row));
        }

        private int Handle(string toolbarString)
        {
            // Searches handles 1001 to 1005 for the command class whose first toolbar string
            // matches; Single throws if none or more than one matches.
            return Enumerable.Range(1001, 5).Single(h => host.Option.GetToolbarString(h, 0) == toolbarString);
        }

        [Fact]
        public void DatafileCommandMakesNewAppendsAndTakesNextFreeName()
        {
            // The second mode-0 request for run.dat finds the name taken and writes run_00001.dat,
            // while the mode-1 line appends to the existing run.dat.
            Assert.True(Run("ETODF '" + Data + "run.dat' 0 First", "ETOLC 'a'",
                "ETODF '" + Data + "run.dat' 0 Second", "ETOLC 'b'",
                "ETODF '" + Data + "run.dat' 1 Appended", "ETOLC 'c'"));

            string[] first = DataLines("run.dat", "c");
            Assert.Equal("[Header]", first[0]);
            Assert.Contains("TITLE, First", first);
            // Skip(3) passes the [Data] marker and the two lines after it, leaving only what the
            // steps wrote: 'a' and 'c' but not 'b'.
            Assert.Equal(new[] { "a", "c" }, first.SkipWhile(l => l != "[Data]").Skip(3));
            string[] second = DataLines("run_00001.dat", "b");
            Assert.Contains("TITLE, Second", second);
            Assert.Equal("b", second.Last());
        }

        [Fact]
        public void DatafileLockedByAnotherProgramKeepsItsRowsUntilReleased()
        {
            Assert.True(Run("ETODF '" + Data + "l.dat' 0 L", "ETOLC 'a'"));
            DataLines("l.dat", "a");
            // The WinForms timer ticks on the pumped UI thread, so it can close the modal message
            // box that would otherwise stop Run from completing.
            using (System.Windows.Forms.Timer closer = new System.Windows.Forms.Timer { Interval = 100 })
            using (new FileStream(Data + "l.dat", FileMode.Open, FileAccess.ReadWrite, FileShare.None))
            {
                // The append check cannot read the file, so a message box calls its format incorrect and
                // the step keeps the file; the row's write meets the lock.
                closer.Tick += (s, e) => Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList().ForEach(f => f.Close());
                closer.Start();
                Assert.True(Run("ETODF '" + Data + "l.dat' 1 L", "ETOLC 'b'"));
                // Held while rows are written about once a second, so at least one write meets the
                // exclusive lock.
                Thread.Sleep(1500);
            }

            // Once the stream is closed, the held row 'b' is written ahead of 'c'.
            Assert.True(Run("ETOLC 'c'"));
            Assert.Equal(new[] { "a", "b", "c" }, DataLines("l.dat", "c").SkipWhile(l => l != "[Data]").Skip(3));
        }

        [Fact]
        public void DatafileRequestedWhileNameIsLockedTakesEffectOnUnlock()
        {
            // The name is locked as while an I-V or dV/dI sweep runs; each request waits 3 s for the unlock.
            Assert.True(Run("ETODF '" + Data + "b.dat' 0 B", "ETOLC 'b'", "ETODF '" + Data + "a.dat' 0 A", "ETOLC 'a'"));
            DataLines("a.dat", "a");
            ACTLogFile logger = ACTApplication.Instance().logger;

            // With the lock set, StartDatafileWrite still returns true, but the change waits until
            // the flag is cleared.
            logger.LockFilenameChange = true;
            Assert.True(logger.StartDatafileWrite(Data + "b.dat", "B", true));
            logger.LockFilenameChange = false;
            // The deferred append request (third argument true) now takes effect, so this comment
            // lands after 'b' in b.dat.
            Assert.True(Run("ETOLC 'appended'"));
            Assert.Equal(new[] { "b", "appended" }, DataLines("b.dat", "appended").SkipWhile(l => l != "[Data]").Skip(3));

            logger.LockFilenameChange = true;
            // With append false and a.dat already present, the deferred new file is named
            // a_00001.dat.
            Assert.True(logger.StartDatafileWrite(Data + "a.dat", "New", false));
            logger.LockFilenameChange = false;
            Assert.True(Run("ETOLC 'new'"));
            Assert.Equal("new", DataLines("a_00001.dat", "new").Last());
        }

        [Fact]
        public void GrabberDataStringHasOneFieldPerItem()
        {
            DataGrabber grabber = ACTApplication.Instance().grabber;
            // With time stamp and temperature off too, every field is blank.
            grabber.set_ItemLogging(0, false);
            grabber.set_ItemLogging(1, false);
            string data = null;

            Assert.True(grabber.GetDataString(ref data, true));
            // With N items there are N-1 commas, giving one empty field per item; for example, 5
            // items give ",,,,".
            Assert.Equal(new string(',', grabber.ItemsLogging.Count - 1), data);
        }

        [Fact]
        public void CommentCommandWritesCommentRow()
        {
            // A comment with an apostrophe, as GetFileString saves it, runs whole.
            Assert.True(Run("ETODF '" + Data + "c.dat' 0 Comments", "ETOLC 'sample mounted'", "ETOLC 'it's cold'"));

            string[] lines = DataLines("c.dat", "it's cold");
            Assert.Equal(new[] { "sample mounted", "it's cold" }, lines.Skip(lines.Length - 2));
        }

        [Fact]
        public void ResistanceCountedMeasureWritesItsRowsAndReleasesHoldoff()
        {
            Assert.True(Run("ETODF '" + Data + "r.dat' 0 R", "ETOR '" + Map + "' 0 3 3" + Settings + " 0", "ETOLC 'done'"));

            string[] lines = DataLines("r.dat", "done");
            Assert.StartsWith("Time Stamp (sec),Temperature (K),Resistance Ch1 (Ohms),Phase Angle Ch1 (deg)",
                lines.SkipWhile(l => l != "[Data]").ElementAt(1));
            // The count field 3 after mode 3 gives exactly three readings.
            Assert.Equal(3, Rows(lines));
            Assert.Equal("done", lines.Last());
        }

        [Fact]
        public void ResistanceContinuousMeasureRunsUntilStopLine()
        {
            // Channel 1 measures continuously; channel 2 takes two readings, which release the step
            // (well before the 20 s timeout of a channel that gets no readings).
            DateTime start = DateTime.Now;
            // The stop line "0 4 4" ends the continuous measure of channel 1; the total time below
            // checks that channel 2's readings released the step rather than the timeout.
            Assert.True(Run("ETODF '" + Data + "r.dat' 0 R", "ETOR '" + Map + "' 0 2" + Settings + " 3 2" + Settings,
                "ETOLC 'measuring'", "ETOR '" + Map + "' 0 4 4", "ETOLC 'stopped'"));
            Assert.True(DateTime.Now - start < TimeSpan.FromSeconds(20));
            // Gives the data file time to receive rows before it is read.
            Thread.Sleep(2500);

            string[] lines = DataLines("r.dat", "stopped");
            Assert.True(Rows(lines) >= 2);
            Assert.Equal("stopped", lines.Last());
        }

        [Fact]
        public void ResistanceExcitationLeftOnIsTurnedOffWhenSequenceEnds()
        {
            // The sequence ends with the excitation still on, so only the end-of-sequence handling
            // can write the log line checked below.
            Assert.True(Run("ETOR '" + Map + "' 0 1" + Settings + " 0"));

            Assert.True(Pump(() => File.ReadAllText(Log).Contains("Sequence ended, turning the resistance excitation off."), 5));
        }

        [Fact]
        public void IVMeasureOnEitherChannelWritesOneRowAndReleasesHoldoffOnce()
        {
            // Each I-V run ends once, on its own channel's reading, so the dV/dI step after them
            // runs on the channel its CH field names (2) and stores its rows.
            Assert.True(Run("ETODF '" + Data + "iv.dat' 0 IV", "ETOIV '" + Map + "' 0 0 0.001 10 0 1 0 1 0 0 0 0 0", "ETOLC 'ch1'",
                "ETOIV '" + Map + "' 0 1 0.001 10 0 1 0 1 0 0 0 0 0", "ETOLC 'ch2'",
                "ETODVDI '" + Map + "' 0 1 0.001 10 0 0.1 0 1 0 0 0 0 0.002 0 1 1 0", "ETOLC 'done'"));

            string[] data = DataLines("iv.dat", "done").SkipWhile(l => l != "[Data]").Skip(3).ToArray();
            // The first four lines, read as row or comment, show exactly one reading per I-V step,
            // each before its own comment.
            Assert.Equal(new[] { "row", "ch1", "row", "ch2" }, data.Take(4).Select(l => l.StartsWith(Row) ? "row" : l));
            Assert.True(Rows(data.Skip(4).ToArray()) >= 2);
            string[] log = File.ReadAllLines(Log);
            // Each of the two I-V steps logs disabling output once, so a count other than two
            // means a step ended more or less than once.
            Assert.Equal(2, log.Count(l => l.EndsWith("--IV Measure Disabling Output--")));
            // The last wiring line comes from the dV/dI step and must name channel 2.
            Assert.EndsWith("Ch. 2 wiring = 4-wire.", log.Last(l => l.Contains("wiring")));
        }

        [Fact]
        public void DVDISweepWritesRowsAndReleasesHoldoff()
        {
            // Quadrant 0 to 1 in one step: two points, at 0 and at the full DC offset; then a sweep
            // of quadrant 1 alone, ramped to its start offset first: one point.
            Assert.True(Run("ETODF '" + Data + "d.dat' 0 DVDI",
                "ETODVDI '" + Map + "' 0 0 0.001 10 0 0.1 0 1 0 0 0 0 0.002 0 1 1 0", "ETOLC 'ramp'",
                "ETODVDI '" + Map + "' 0 0 0.001 10 0 0.1 0 1 0 0 1 0 0.002 1 1 1 0", "ETOLC 'done'"));

            string[] lines = DataLines("d.dat", "done");
            // Lines before 'ramp' come from the first sweep, which has two points.
            Assert.True(Rows(lines.TakeWhile(l => l != "ramp").ToArray()) >= 2);
            // Lines from 'ramp' on include the second sweep's single point.
            Assert.True(Rows(lines.SkipWhile(l => l != "ramp").ToArray()) >= 1);
            Assert.Equal("done", lines.Last());
        }

        [Fact]
        public void SequenceItemsParseRenderAndDestroy()
        {
            ETOOptionInterface eto = host.Option;
            int hDatafile = Handle("New Datafile");
            // A new item of the New Datafile class, used for parse and render calls.
            int item = eto.GetClassItem(hDatafile, 0, 0);

            // The datafile parser returns 1 for a line it accepts, while the resistance parser
            // below returns 0 for an accepted line.
            Assert.Equal(1, eto.ParseCommandString(hDatafile, item, @"ETODF 'C:\d\run.dat' 1 Cooldown"));
            Assert.Equal(@"ETODF 'C:\d\run.dat' 1 Cooldown", eto.GetFileString(hDatafile, item));
            // Parsing the rendered string again must give the same string back, which is the round
            // trip a saved sequence relies on.
            Assert.Equal(1, eto.ParseCommandString(hDatafile, item, eto.GetFileString(hDatafile, item)));
            Assert.Equal(@"ETODF 'C:\d\run.dat' 1 Cooldown", eto.GetFileString(hDatafile, item));
            Assert.Equal("Append to ETO Datafile: \"C:\\d\\run.dat\"", eto.GetEditorString(hDatafile, item));
            int hResistance = Handle("ETO Resistance");
            int copy = eto.GetClassItem(hResistance, 0, 0);
            Assert.Equal(0, eto.ParseCommandString(hResistance, copy, "ETOR '" + Map + "' 0 3 5" + Settings + " 0"));
            Assert.Equal("ETO Resistance Ch. 1: Meas. 5 times 0.001mA 10Hz for 0.1sec", eto.GetEditorString(hResistance, copy));

            // The first destroy returns 0; afterwards the item renders as **ERROR**, and a second
            // destroy returns 1.
            Assert.Equal(0, eto.DestroySeqCmd(hDatafile, item));
            Assert.Equal("**ERROR**", eto.GetFileString(hDatafile, item));
            Assert.Equal(1, eto.DestroySeqCmd(hDatafile, item));
        }

        [Fact]
        public void MalformedLinesAreHandledAsTheParsersSay()
        {
            ETOOptionInterface eto = host.Option;
            int hDatafile = Handle("New Datafile");
            int hResistance = Handle("ETO Resistance");
            int hComment = Handle("Datafile Comment");
            int datafile = eto.GetClassItem(hDatafile, 0, 0);
            int resistance = eto.GetClassItem(hResistance, 0, 0);
            int comment = eto.GetClassItem(hComment, 0, 0);

            // An unquoted path is rejected with 0.
            Assert.Equal(0, eto.ParseCommandString(hDatafile, datafile, "ETODF run.dat 0 Title"));
            // A title of two words is rejected with 0.
            Assert.Equal(0, eto.ParseCommandString(hDatafile, datafile, "ETODF 'C:\\d\\run.dat' 0 Two Words"));
            Assert.Equal(0, eto.ParseCommandString(hComment, comment, "ETOLC no quotes"));
            // Unlike the datafile and comment parsers, the resistance parser returns 1 for this
            // line.
            Assert.Equal(1, eto.ParseCommandString(hResistance, resistance, "ETOR no quotes"));
            // A short line keeps what it read and reports no error.
            Assert.Equal(0, eto.ParseCommandString(hResistance, resistance, "ETOR '" + Map + "' 0"));
            Assert.Equal(0, eto.ParseCommandString(hResistance, resistance, "ETOR '" + Map + "' 0 3"));
            Assert.Equal(0, eto.ParseCommandString(hResistance, resistance, "ETOR '" + Map + "' 0 3 5 0 0.001"));
            Assert.Equal(0, eto.ParseCommandString(hResistance, resistance, "ETOR '" + Map + "' 0 3 5 0 0.001 10 0.1 0 1 0"));
            Assert.Equal(0, eto.ParseCommandString(hResistance, resistance, "ETOR '" + Map + "' 0 4"));
            // Item 1 here is not taken from GetClassItem.
            Assert.Equal(1, eto.ParseCommandString(hResistance, 1, "ETOR '" + Map + "' 0 4 4"));
        }

        [Fact]
        public void AbortMeasurementStopsRunningStep()
        {
            // 100 resistance readings and a 50-step dV/dI sweep would take far longer than the
            // test allows, so the row limit at the end shows that both aborts took hold.
            Task<bool> run = Start("ETODF '" + Data + "a.dat' 0 Abort", "ETOR '" + Map + "' 0 3 100" + Settings + " 0",
                "ETODVDI '" + Map + "' 0 0 0.001 10 0 0.1 0 1 0 0 0 0 0.002 0 4 50 0", "ETOLC 'done'");
            // Aborting only after rows appear makes sure the resistance step is actually
            // measuring.
            Assert.True(Pump(() => File.Exists(Data + "a.dat") && Rows(File.ReadAllLines(Data + "a.dat")) > 0));
            host.Option.AbortMeasurement(Handle("ETO Resistance"), 0);
            // Waits for the dV/dI step to start before aborting it, so the abort reaches that step
            // and not the next one.
            Assert.True(Pump(() => File.ReadAllText(Log).Contains("--dV/dI Setup Complete Starting Measure--")));
            host.Option.AbortMeasurement(Handle("ETO dVdI"), 0);

            // The sequence must still finish with every holdoff released after both aborts.
            Assert.True(Pump(() => run.IsCompleted, 10) && run.Result);
            Assert.True(Rows(DataLines("a.dat", "done")) < 20);
        }
    }
}
