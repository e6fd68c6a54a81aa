using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace ETOOption.Tests
{
    /// <summary>
    /// The option's dialogs, opened from the example host's menu in simulation, in the folder and
    /// host of OptionJobTests' fixture. Message boxes the dialogs show are closed and kept.
    /// </summary>
    public class DialogTests : IDisposable
    {
        private readonly OptionJobTests fixture = new OptionJobTests();
        private readonly List<string> messages = new List<string>();
        private readonly Timer messageCloser = new Timer();

        public DialogTests()
        {
            fixture.InstalledHost();
            messageCloser.Interval = 100;
            messageCloser.Tick += (s, e) =>
            {
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToArray())
                {
                    messages.Add((string)Field(box, "msgbox_text"));
                    box.Close();
                }
            };
        }

        public void Dispose()
        {
            fixture.Dispose();
            messageCloser.Dispose();
        }

        private static object Field(object owner, string name)
        {
            Type type = owner.GetType();
            while (type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance) == null)
                type = type.BaseType;
            return type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        private T Open<T>(string item) where T : Form
        {
            messageCloser.Start();
            fixture.MenuItem(item).PerformClick();
            Application.DoEvents();
            return Application.OpenForms.OfType<T>().Single(f => f.Visible);
        }

        [Fact]
        public void EachMenuItemOpensItsDialog()
        {
            Open<SimpleResistanceDialog>("Resistance...");
            Open<DVDIDialog>("dV/dI...");
            Open<IVDialog>("I-V...");
            Open<SampleConfigurationDlg>("Sample Configuration...");
            Open<SampleInstallationWizard>("Sample Installation Wizard...");
            Open<StatusCalculator>("Status Calculator...");
            Open<AboutDialog>("About...");
            Application.OpenForms.OfType<ACTLogDlg>().Last().Visible = false;
            Open<ACTLogDlg>("Event Log");

            fixture.MenuItem("Advanced").PerformClick();
            Open<ResistanceMeasurementDlg>("Resistance...");
        }

        [Fact]
        public void StatusCalculatorQueriesAndTranslatesTheStatusWord()
        {
            StatusCalculator calculator = Open<StatusCalculator>("Status Calculator...");
            TextBox statusBox = (TextBox)Field(calculator, "statusBox");
            RichTextBox resultBox = (RichTextBox)Field(calculator, "resultBox");

            ((Button)Field(calculator, "queryButton")).PerformClick();
            Assert.Equal("0x0000", statusBox.Text);
            Assert.Contains("No bits set", resultBox.Text);

            statusBox.Text = "0x8005";
            ((Button)Field(calculator, "stateButton")).PerformClick();
            Assert.Equal(new[] { "Bit 0 (0x1) set", "Bit 2 (0x4) set", "Bit 15 (0x8000) set" }, resultBox.Lines.Where(l => l.StartsWith("Bit")));

            statusBox.Text = "status";
            ((Button)Field(calculator, "stateButton")).PerformClick();
            Assert.StartsWith("The status word must be", resultBox.Text);
        }

        [Fact]
        public void AboutShowsVersionAndSerial()
        {
            ACTApplication.Instance().ACTHW.serialNo = "ETO-0042";

            AboutDialog about = Open<AboutDialog>("About...");

            string info = ((Label)Field(about, "infoLabel")).Text;
            Assert.Contains(ACTApplication.Instance().GetAppVersion(), info);
            Assert.Contains("ETO-0042", info);
        }

        [Fact]
        public void InvalidFieldValuesAreRefusedAsValidationSays()
        {
            SimpleResistanceDialog resistance = Open<SimpleResistanceDialog>("Resistance...");
            TextBox count = ((TextBox[])Field(resistance, "countBox"))[0];
            Button measure = (Button)Field(resistance, "okButton");
            count.Text = "0";
            ((TextBox[])Field(resistance, "ampBox"))[0].Text = "ten";
            measure.PerformClick();
            Application.DoEvents();
            Assert.Equal(new[] { "The number of measurements must be an integer value greater than zero.", "Amplitude must be a value greater than zero." }, messages);
            Assert.Equal("Measure", measure.Text);
            Assert.True(measure.Enabled);
            Assert.False((bool)Field(resistance, "measuring"));

            IVDialog iv = Open<IVDialog>("I-V...");
            TextBox sweeps = (TextBox)Field(iv, "tbSweepCount");
            sweeps.Text = "-3";
            iv.ValidateChildren();
            Assert.Equal("1", sweeps.Text);
            Assert.Equal("Sweep count must be an integer value greater than zero.", messages.Last());

            DVDIDialog dvdi = Open<DVDIDialog>("dV/dI...");
            TextBox steps = (TextBox)Field(dvdi, "tbSteps");
            steps.Text = "2.5";
            dvdi.ValidateChildren();
            Assert.Equal("1", steps.Text);
            Assert.Equal("Step count must be a non-zero integer value.", messages.Last());
        }
    }
}
