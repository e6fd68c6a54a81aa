using System;
using System.IO;
using System.Linq;
using Xunit;

namespace ETOOption.Tests
{
    /// <summary>
    /// The hardware path: the option installed without simulation on the stand-in CAN bus
    /// (stubs/cancomm) declared by eto-bus.txt: node 19 the module, node 5 a temperature controller.
    /// </summary>
    public class HardwareTests : IDisposable
    {
        private readonly OptionJobTests option = new OptionJobTests();

        public void Dispose()
        {
            option.Dispose();
            Environment.SetEnvironmentVariable("CANCOMM_BUS", null);
        }

        /// <summary>The example bus, less the lines that start with leaveOut.</summary>
        private static void DeclareBus(string leaveOut = "#")
        {
            string[] lines = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eto-bus.txt"));
            File.WriteAllLines("bus.txt", lines.Where(l => !l.StartsWith(leaveOut)));
            Environment.SetEnvironmentVariable("CANCOMM_BUS", Path.GetFullPath("bus.txt"));
        }

        private static unsafe int NodeValue(int node, int index, int subIndex, int type)
        {
            int value;
            Assert.Equal(0, QdCan.Instance().GetSDO(index, subIndex, type, node, &value));
            return value;
        }

        [Fact]
        public void InstallConnectsToModuleAndSetsUpPdos()
        {
            DeclareBus();
            option.InstallHardware();

            Assert.Contains("FW Version: 2.1.4", OptionJobTests.LogLines());
            Assert.Equal("ETO-0042", ACTApplication.Instance().ACTHW.serialNo);
            Assert.Equal(0x193, NodeValue(19, 0x1800, 1, 1));
            Assert.Equal(0x293, NodeValue(19, 0x1801, 1, 1));
        }

        [Fact]
        public void InstallWithoutModuleLogsFailure()
        {
            DeclareBus("19 ");
            option.InstallHardware();

            string[] lines = OptionJobTests.LogLines();
            Assert.Contains("Error!  Failed to get ETO module device HW version.", lines);
            Assert.Contains("Error!  ETO module not available.", lines);
        }
    }
}
