/*
 * Runs the option with simulation off against a bus declaration copied from eto-bus.txt. Each test
 * drops the lines that start with a prefix to take away a node or some of its entries. The results
 * are judged by the log window, by values read back from the bus with GetSDO, and by the rows of
 * data files that sequences run by the host write. Every test calls DeclareBus before Install.
 * Each test owns an OptionJobTests for its working folder and host, and Dispose closes both and
 * clears the variable.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using ElectricalTransport;
using ETOHost;
using Xunit;
using static ETOOption.Tests.OptionJobTests;

namespace ETOOption.Tests
{
    /// <summary>
    /// The hardware path: the option installed without simulation on the stand-in CAN bus
    /// (stubs/cancomm) declared by eto-bus.txt: node 19 the module, node 5 a temperature controller.
    /// </summary>
    public class HardwareTests : IDisposable
    {
        /// <summary>
        /// A field initializer, so the fresh folder is current before DeclareBus writes bus.txt
        /// into it.
        /// </summary>
        private readonly OptionJobTests option = new OptionJobTests();

        public void Dispose()
        {
            option.Dispose();
            Environment.SetEnvironmentVariable("CANCOMM_BUS", null);
        }

        /// <summary>The example bus, less the lines that start with leaveOut.</summary>
        private static void DeclareBus(string leaveOut = "#")
        {
            // Every line that starts with the prefix is dropped: the default drops only lines
            // starting with #, "19 " drops every line of node 19, and "19 6160 1 " drops only the
            // lines that start with that text.
            string[] lines = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eto-bus.txt"));
            File.WriteAllLines("bus.txt", lines.Where(l => !l.StartsWith(leaveOut)));
            Environment.SetEnvironmentVariable("CANCOMM_BUS", Path.GetFullPath("bus.txt"));
        }

        private static unsafe int NodeValue(int node, int index, int subIndex, int type)
        {
            int value;
            // GetSDO writes through the pointer into the local; a result of 0 is asserted before
            // the value is used.
            Assert.Equal(0, QdCan.Instance().GetSDO(index, subIndex, type, node, &value));
            return value;
        }

        /// <summary>
        /// Runs one resistance reading on channel 1 (amplitude 0.0005 at 17.3 Hz) into a new data file, logging
        /// the .qmap items given, with a module that sends no PDOs (it is polled); returns the data
        /// row once the measurement has reset both channels.
        /// </summary>
        private string[] MeasureWithMap(params string[] qmapItems)
        {
            const string dataFile = @"C:\QdVersaLab\Data\ETO\run.dat";
            DeclareBus("19 180");
            File.WriteAllLines("map.qmap", qmapItems);
            // A data file command, then one resistance reading that logs the map's items.
            File.WriteAllLines("run.seq", new[] { "ETODF '" + dataFile + "' 0 Title",
                "ETOR '" + Path.GetFullPath("map.qmap") + "' 0 3 1 2 0.0005 17.3 1 0 0 0 0 0 0" });
            HostForm host = option.Install(false);

            // The sequence runs as a task while Pump keeps messages flowing; it must end and
            // report true.
            Task<bool> run = host.RunSequence("run.seq");
            Pump(() => run.IsCompleted);
            Assert.True(run.IsCompleted && run.Result);
            // Waits for the log to show the channel 2 setpoint line twice before reading the file.
            Pump(() => LogWindowLines().Count(l => l == "Ch. 2 DC current setpoint = 0 mA.") == 2);
            string[] lines = { };
            // The lambda stores each read in lines, and the wait ends once a line exists three
            // lines past [Data]; the last line read is the row returned. If the wait times out
            // with no file, lines stays empty and Last throws.
            Pump(() => File.Exists(dataFile) && (lines = File.ReadAllLines(dataFile)).SkipWhile(l => l != "[Data]").Skip(3).Any());
            return lines.Last().Split(',');
        }

        [Fact]
        public void InstallConnectsToModuleAndSetsUpPdos()
        {
            DeclareBus();
            option.Install(false);

            Assert.Contains("FW Version: 2.1.4", LogWindowLines());
            Assert.Equal("ETO-0042", ACTApplication.Instance().ACTHW.serialNo);
            // 0x193 and 0x293 are 0x180 and 0x280 plus the module's node number 19 (0x13).
            Assert.Equal(0x193, NodeValue(19, 0x1800, 1, 1));
            Assert.Equal(0x293, NodeValue(19, 0x1801, 1, 1));
        }

        [Fact]
        public void InstallWithoutModuleLogsFailure()
        {
            // Dropping every line that starts with "19 " takes the module off the bus.
            DeclareBus("19 ");
            option.Install(false);

            string[] lines = LogWindowLines();
            Assert.Contains("Error!  Failed to get ETO module device HW version.", lines);
            Assert.Contains("Error!  ETO module not available.", lines);
        }

        [Fact]
        public void ResetSystemReconnectsToModule()
        {
            DeclareBus();
            option.Install(false);

            Assert.True(ACTApplication.Instance().ACTHW.ResetSystem());
            // The first FW Version line came from install, so a second one within 5 seconds shows
            // the reconnect.
            Assert.True(Pump(() => LogWindowLines().Count(l => l == "FW Version: 2.1.4") == 2, 5));
        }

        [Fact]
        public void MeasurementWhoseSettingsAreRefusedDoesNotStartAndReleasesItsStep()
        {
            // The module refuses channel 1's averaging time, a setting every measurement writes.
            DeclareBus("19 6160 1 ");
            File.WriteAllLines("map.qmap", new[] { "Channel1 = 19, 0x6110, 0x03, U8, Range Ch1" });
            string map = "'" + Path.GetFullPath("map.qmap") + "' 0 ";
            const string settings = " 0 0.001 10 0.1 0 1 0 0 0";
            // Four resistance lines, one dV/dI line and one I-V line, each logging channel 1's
            // range through the map; the sequence must still complete and report true within 60
            // seconds.
            File.WriteAllLines("run.seq", new[] { "ETOR " + map + "1" + settings + " 0", "ETOR " + map + "2" + settings + " 0",
                "ETOR " + map + "3 1" + settings + " 0", "ETODVDI " + map + "0 0.001 10 0 0.1 0 1 0 0 0 0 0.002 0 1 1 0",
                "ETOIV " + map + "0 0.001 10 0 1 0 1 0 0 0 0 0", "ETOR " + map + "5 5" });
            HostForm host = option.Install(false);

            Task<bool> run = host.RunSequence("run.seq");
            Assert.True(Pump(() => run.IsCompleted, 60) && run.Result);
            string[] lines = LogWindowLines();
            Assert.Contains("Not all parameters successfully written, Excitation not set.", lines);
            Assert.Equal(2, lines.Count(l => l == "Not all parameters successfully written, aborting Resistance measurement."));
            Assert.DoesNotContain("--Resistance Setup Complete Starting Measure--", lines);
            Assert.Contains("Not all parameters successfully written, aborting dV/dI measurement.", lines);
            Assert.DoesNotContain("--dV/dI Setup Complete Starting Measure--", lines);
            Assert.Contains("Not all parameter successfully, aborting IV measurement.", lines);
            // Searches handles 1001 to 1005 for the single one whose toolbar name is ETO IV.
            int hIV = Enumerable.Range(1001, 5).Single(h => host.Option.GetToolbarString(h, 0) == "ETO IV");
            // 2: aborted, no longer running.
            Assert.Equal(2, ((MeasureParamsBase)ACTApplication.Instance().MeasureManager.GetPrototypeFromHandle(hIV)).MeasureStatus);
        }

        [Fact]
        public void MeasurementSettingsReachModuleAndReadBack()
        {
            string[] row = MeasureWithMap("Channel1 = 19, 0x6110, 0x03, U8, Range Ch1",
                "Channel2 = 19, 0x6110, 0x06, FLT, Amplitude Ch1", "Channel3 = 19, 0x6160, 0x13, U32, Measure Mode Ch1");

            // Columns 2 to 4 follow the time stamp and temperature; the amplitude is formatted
            // with the current culture.
            Assert.Equal(new[] { "1", 0.0005f.ToString(), "0" }, row.Skip(2).Take(3));
        }

        [Fact]
        public void QmapColumnOfAnotherNodeCarriesItsValue()
        {
            string[] row = MeasureWithMap("Channel1 = 5, 0x2001, 0x01, FLT, Controller T (K)");

            // Node 5 is not the module, yet its item's value of 295.5 lands in the first map
            // column.
            Assert.Equal(295.5f.ToString(), row[2]);
        }
    }
}
