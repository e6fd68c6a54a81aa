/*
 * Gives each test a fresh temporary folder as the current directory and a host to install the
 * option into, and checks the option's start, its menu items and its shutdown through that host.
 * The other test classes create an instance as a field to reuse this setup, together with Install,
 * OptionItem, LogWindowLines and Pump. Waits go through Pump or LogFileText, which poll with a
 * time limit instead of blocking. Dispose closes any host still open, restores the previous
 * current directory and deletes the folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ETOHost;
using Xunit;

namespace ETOOption.Tests
{
    /// <summary>
    /// The option's start, menu commands and shutdown, driven through the example host in
    /// simulation. Each test runs in a fresh working folder, where the option's C:\ paths are plain
    /// names (Mono).
    /// </summary>
    public class OptionJobTests : IDisposable
    {
        private const string SystemFolder = @"C:\QdVersaLab\Electrical Transport\System";
        private const string LogFile = @"C:\QdVersaLab\Electrical Transport\Log Files\ETOLog.txt";
        /// <summary>
        /// Read at construction, before the constructor changes the current directory.
        /// </summary>
        private readonly string previousFolder = Environment.CurrentDirectory;
        /// <summary>
        /// The 32-digit N form of a new Guid gives each instance its own folder name.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), "ETOOptionTests" + Guid.NewGuid().ToString("N"));
        private HostForm host;

        public OptionJobTests()
        {
            Directory.CreateDirectory(folder);
            Environment.CurrentDirectory = folder;
        }

        public void Dispose()
        {
            // A test may already have closed the host, so Close is only called on one that is
            // still open.
            if (host != null && !host.IsDisposed)
                host.Close();
            Environment.CurrentDirectory = previousFolder;
            // Restored first, so the folder is no longer the current directory when it is deleted
            // with all its contents.
            Directory.Delete(folder, true);
        }

        /// <summary>
        /// Installs the option in this fixture's folder, in simulation unless told otherwise, also
        /// for the other job tests; Dispose closes it.
        /// </summary>
        internal HostForm Install(bool simulating = true)
        {
            // Replaces any earlier host in this fixture, and only the latest is closed by Dispose.
            // One pass of the message loop after Show lets queued startup messages run.
            host = new HostForm(simulating);
            host.Show();
            Application.DoEvents();
            return host;
        }

        internal ToolStripMenuItem OptionItem(string text)
        {
            // Single throws unless the menu strip has exactly one ETO menu and that menu has
            // exactly one item with this text.
            ToolStripMenuItem menu = host.MainMenuStrip.Items.OfType<ToolStripMenuItem>().Single(m => m.Text == "ETO");
            return menu.DropDownItems.OfType<ToolStripMenuItem>().Single(m => m.Text == text);
        }

        internal static string[] LogWindowLines()
        {
            // The last ACTLogDlg opened is taken as the log window; it must be visible, and the
            // items of its single ListBox are returned as strings.
            ACTLogDlg logWindow = Application.OpenForms.OfType<ACTLogDlg>().Last();
            Assert.True(logWindow.Visible);
            return logWindow.Controls.OfType<ListBox>().Single().Items.Cast<string>().ToArray();
        }

        private static string LogFileText(string awaited)
        {
            string text = "";
            // Polls up to 50 times at 100 ms, about 5 seconds, and returns the last text read,
            // possibly empty, whether or not it holds the awaited text.
            for (int i = 0; i < 50 && !text.Contains(awaited); i++)
            {
                Thread.Sleep(100);
                text = File.Exists(LogFile) ? File.ReadAllText(LogFile) : "";
            }
            return text;
        }

        [Fact]
        public void InstallInSimulationCreatesFoldersWindowsLogAndMenus()
        {
            Install();

            foreach (string folder in new[] { SystemFolder, @"C:\QdVersaLab\Electrical Transport\Log Files", @"C:\QdVersaLab\Data\ETO" })
                Assert.True(Directory.Exists(folder), folder);
            Assert.True(ACTApplication.Instance().actConsoleDlg.Visible);
            string[] lines = LogWindowLines();
            Assert.Contains("Electrical Transport Option Startup", lines);
            Assert.Contains(ACTApplication.Instance().GetAppVersion(), lines);
            Assert.Equal("Startup complete", lines.Last());
            Assert.Contains("Startup complete", LogFileText("Startup complete"));
            // Each of the five handles from 1001 to 1005 must give a toolbar name rather than
            // **ERROR**.
            for (int hMeasure = 1001; hMeasure <= 1005; hMeasure++)
                Assert.NotEqual("**ERROR**", host.Option.GetToolbarString(hMeasure, 0));
            Assert.Equal("Console", OptionItem("Console").Text);
            Assert.Equal("Advanced", OptionItem("Advanced").Text);
        }

        [Fact]
        public void DebugMessagesOnInIniShowsDebugLines()
        {
            // Written into the system folder before install, so the option starts with debug
            // messages on.
            File.WriteAllText(SystemFolder + @"\ETO.ini", "[Config]\r\nDebugMessagesOn=1\r\n");
            Install();

            // A level 4 message must then reach both the window and the file with the Debug:
            // prefix.
            ACTApplication.Instance().LogMessage(4, "probe");

            Assert.Contains("Debug: probe", LogWindowLines());
            Assert.Contains("Debug: probe", LogFileText("Debug: probe"));
        }

        [Fact]
        public void ConsoleItemShowsConsole()
        {
            Install();
            ACTMainForm console = ACTApplication.Instance().actConsoleDlg;
            // Hidden first, so it is the item that makes it visible again.
            console.Visible = false;

            OptionItem("Console").PerformClick();

            Assert.True(console.Visible);
            Assert.True(ACTApplication.Instance().ACTActivated);
        }

        [Fact]
        public void AdvancedItemTogglesCheckAndResistanceDialog()
        {
            Install();
            ToolStripMenuItem advanced = OptionItem("Advanced");

            // Each click toggles the check and the dialog ResistDlg holds; DoEvents lets the
            // click's effects finish before the checks.
            advanced.PerformClick();
            Application.DoEvents();
            Assert.True(advanced.Checked);
            Assert.IsType<ResistanceMeasurementDlg>(ACTApplication.Instance().ResistDlg);

            advanced.PerformClick();
            Application.DoEvents();
            Assert.False(advanced.Checked);
            Assert.IsType<SimpleResistanceDialog>(ACTApplication.Instance().ResistDlg);
        }

        [Fact]
        public void AboutItemShowsAboutDialog()
        {
            Install();

            OptionItem("About...").PerformClick();

            Assert.True(ACTApplication.Instance().aboutDlg.Visible);
        }

        [Fact]
        public void ClosingHostShutsOptionDown()
        {
            Install();
            // Kept before the close, which sets actConsoleDlg to null.
            ACTApplication app = ACTApplication.Instance();
            ACTMainForm console = app.actConsoleDlg;
            app.LogMessage(1, "Last line before unload");

            host.Close();

            // The line logged just before closing must be in the log file by the time Close
            // returns.
            Assert.Contains("Last line before unload", File.ReadAllText(LogFile));
            Assert.True(console.IsDisposed);
            Assert.Null(app.actConsoleDlg);
            Assert.DoesNotContain(Application.OpenForms.OfType<ETOBaseForm>(), f => f.Visible);
        }

        [Fact]
        public void DisposedGrabberStopsGrabbing()
        {
            // Disposed while its thread-pool wait is registered: a later timeout would grab into
            // the released buffers and throw on a pool thread.
            int grabs = 0;
            DataGrabber grabber = new DataGrabber();
            grabber.Period = 100;
            grabber.retrievedHandler += () => grabs++;
            // Waits up to 2 seconds for the first grab at the 100 ms period.
            Assert.True(Pump(() => grabs > 0, 2));

            grabber.Dispose();

            Assert.False(grabber.Grabbing);
        }

        /// <summary>Runs the message loop until done holds or the time is up; returns done.</summary>
        internal static bool Pump(Func<bool> done, int seconds = 30)
        {
            // 20 rounds of 50 ms make one second, so the default 30 seconds allows up to 600
            // rounds. done is checked once more after the loop, so a condition met during the last
            // sleep still counts; with zero seconds it is only checked once.
            for (int i = 0; i < seconds * 20 && !done(); i++)
            {
                Application.DoEvents();
                Thread.Sleep(50);
            }
            return done();
        }
    }
}
