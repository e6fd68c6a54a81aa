/*
 * Opens the option's dialogs from the example host's ETO menu in simulation and works their
 * private controls by reflection through Field. The results are judged by what the dialogs store,
 * what they show, the texts of their message boxes and the rows of the default data file. The
 * fixture field sets up the working folder and host before the constructor body runs; the
 * constructor then copies the bus declaration there, points CANCOMM_BUS at it and installs the
 * host. Open starts a 100 ms timer that closes every message box and keeps its text in messages,
 * so refusals can be checked in order. Waits go through Pump, which keeps the message loop running
 * while it polls.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ElectricalTransport;
using Xunit;
using static ETOOption.Tests.OptionJobTests;

namespace ETOOption.Tests
{
    /// <summary>
    /// The option's dialogs, opened from the example host's menu in simulation, in the folder and
    /// host of OptionJobTests' fixture. Message boxes the dialogs show are closed and kept.
    /// </summary>
    public class DialogTests : IDisposable
    {
        /// <summary>
        /// A field initializer, so this folder is already current when the constructor copies
        /// bus.txt into it; Dispose calls its Dispose to close the host and delete the folder.
        /// </summary>
        private readonly OptionJobTests fixture = new OptionJobTests();
        /// <summary>
        /// Texts of the closed message boxes, in the order they were closed; AssertRefused reads
        /// the latest, and InvalidFieldValuesAreRefusedAsValidationSays compares the whole list.
        /// </summary>
        private readonly List<string> messages = new List<string>();
        /// <summary>
        /// A Windows Forms timer ticks on the UI thread and only while messages are pumped, which
        /// includes the modal loop of a message box, so it can close a box a dialog is blocked on.
        /// It does not run until Open starts it.
        /// </summary>
        private readonly Timer messageCloser = new Timer();
        private readonly ETOHost.HostForm host;

        /// <summary>
        /// The file that measurements started from the dialogs write to; DataRows reads it, and
        /// tests also check its INFO and header lines.
        /// </summary>
        private const string DataFile = @"C:\QdVersaLab\Data\ETO\eto_default.dat";

        public DialogTests()
        {
            // The simulated module; map items of node 5 are read from the stand-in CAN bus.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eto-bus.txt"), "bus.txt");
            // GetFullPath resolves bus.txt against the fixture's folder, which is current at this
            // point, so the variable names the copy just made.
            Environment.SetEnvironmentVariable("CANCOMM_BUS", Path.GetFullPath("bus.txt"));
            // Installed only after the variable is set.
            host = fixture.Install();
            messageCloser.Interval = 100;
            messageCloser.Tick += (s, e) =>
            {
                // MessageBoxForm is matched by its type name. ToArray takes a snapshot of
                // OpenForms, because Close removes forms from it and changing a collection while
                // enumerating it throws.
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToArray())
                {
                    // Field walks up the base classes, so the text is found whichever class of the
                    // box declares msgbox_text.
                    messages.Add((string)Field(box, "msgbox_text"));
                    box.Close();
                }
            };
        }

        public void Dispose()
        {
            // Closes the host, restores the previous current folder and deletes this test's folder
            // before the timer goes; the variable is cleared last.
            fixture.Dispose();
            messageCloser.Dispose();
            Environment.SetEnvironmentVariable("CANCOMM_BUS", null);
        }

        /// <summary>
        /// Reads a private instance field by name. GetField with NonPublic does not return private
        /// fields declared by base classes, so the loop climbs from the runtime type until a class
        /// declares it. A name no class declares leaves type null, and the next call then throws
        /// NullReferenceException.
        /// </summary>
        private static object Field(object owner, string name)
        {
            Type type = owner.GetType();
            while (type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance) == null)
                type = type.BaseType;
            return type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        /// <summary>
        /// Clicks Measure and follows the button: Stop while the measure runs, Measure again once it
        /// has ended (or, with stop, once Stop has been clicked after the first data row).
        /// </summary>
        private static void Measure(Button button, bool stop = false)
        {
            button.PerformClick();
            // The button turns into an enabled Stop once the measure is running; Pump waits up to
            // its default 30 seconds.
            Assert.True(Pump(() => button.Text == "Stop" && button.Enabled));
            if (stop)
            {
                // Stop is clicked only after the first data row is in the file, so a stopped run
                // still leaves at least one row.
                Assert.True(Pump(() => DataRows().Length > 0));
                button.PerformClick();
            }
            Assert.True(Pump(() => button.Text == "Measure" && button.Enabled));
        }

        private static string[] DataRows()
        {
            // Data rows are the lines that start with this prefix, so header and INFO lines are
            // left out. With no file yet the result is empty, which lets Pump poll before the
            // measurement creates the file.
            return File.Exists(DataFile) ? File.ReadAllLines(DataFile).Where(l => l.StartsWith("0,300,")).ToArray() : new string[0];
        }

        private T Open<T>(string item) where T : Form
        {
            messageCloser.Start();
            fixture.OptionItem(item).PerformClick();
            // One pass of the message loop lets the clicked item show its form before it is looked
            // up.
            Application.DoEvents();
            // Single throws unless exactly one visible form of type T, or of a subclass, is open,
            // so a dialog already shown must be hidden before its item is clicked again.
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
            StatusCalculator calculator = Open<StatusCalculator>("Status Calculator...");
            Open<AboutDialog>("About...");
            // The log window is already visible after install, as LogWindowLines asserts. Hiding
            // the last one lets Open find exactly one visible ACTLogDlg after the Event Log item
            // shows it.
            Application.OpenForms.OfType<ACTLogDlg>().Last().Visible = false;
            Open<ACTLogDlg>("Event Log");

            // Advanced swaps the resistance dialog for ResistanceMeasurementDlg, so the same
            // Resistance... item now opens that one.
            fixture.OptionItem("Advanced").PerformClick();
            Open<ResistanceMeasurementDlg>("Resistance...");

            // Closing the host must leave no ETOBaseForm visible, and must leave the calculator
            // disposed rather than just hidden.
            host.Close();
            Assert.DoesNotContain(Application.OpenForms.OfType<ETOBaseForm>(), f => f.Visible);
            Assert.True(calculator.IsDisposed);
        }

        [Fact]
        public void StatusCalculatorQueriesAndTranslatesTheStatusWord()
        {
            StatusCalculator calculator = Open<StatusCalculator>("Status Calculator...");
            TextBox statusBox = (TextBox)Field(calculator, "statusBox");
            RichTextBox resultBox = (RichTextBox)Field(calculator, "resultBox");

            ((Button)Field(calculator, "queryButton")).PerformClick();
            // In simulation the query gives a zero status word, shown as 0x0000 with no bits set.
            Assert.Equal("0x0000", statusBox.Text);
            Assert.Contains("No bits set", resultBox.Text);

            // 0x8005 = 0x8000 + 0x4 + 0x1, so bits 15, 2 and 0 are set; the Bit lines are expected
            // in ascending bit order, each with its mask.
            statusBox.Text = "0x8005";
            ((Button)Field(calculator, "stateButton")).PerformClick();
            Assert.Equal(new[] { "Bit 0 (0x1) set", "Bit 2 (0x4) set", "Bit 15 (0x8000) set" }, resultBox.Lines.Where(l => l.StartsWith("Bit")));

            // Text that is not a status word gives an explanation in the result box instead of bit
            // lines.
            statusBox.Text = "status";
            ((Button)Field(calculator, "stateButton")).PerformClick();
            Assert.StartsWith("The status word must be", resultBox.Text);
        }

        [Fact]
        public void AboutShowsVersionAndSerial()
        {
            // Set before the dialog opens; its info label must then show this serial next to the
            // version.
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
            // Both entries are invalid: a count of zero and an amplitude that is not a number.
            count.Text = "0";
            ((TextBox[])Field(resistance, "ampBox"))[0].Text = "ten";
            measure.PerformClick();
            Application.DoEvents();
            // The whole list: one box for each refused field, count first, and no others.
            Assert.Equal(new[] { "The number of measurements must be an integer value greater than zero.", "Amplitude must be a value greater than zero." }, messages);
            // The refused count falls back to 1, and the measure never starts: the button keeps
            // its Measure text and stays enabled, and measuring stays false.
            Assert.Equal("1", count.Text);
            Assert.Equal("Measure", measure.Text);
            Assert.True(measure.Enabled);
            Assert.False((bool)Field(resistance, "measuring"));

            // A negative sweep count and a non-integer step count are refused when the entries are
            // validated, without clicking Measure.
            AssertRefused(Open<IVDialog>("I-V..."), "tbSweepCount", "-3", "Sweep count must be an integer value greater than zero.");
            AssertRefused(Open<DVDIDialog>("dV/dI..."), "tbSteps", "2.5", "Step count must be a non-zero integer value.");
        }

        /// <summary>The dialog's box, given text and validated, shows its stored 1 again after message.</summary>
        private void AssertRefused(Form dialog, string box, string text, string message)
        {
            // ValidateChildren raises Validating as leaving the box would. The message box this
            // shows is closed by the timer during its own wait, so by the assertions the box holds
            // 1 and messages ends with the text.
            TextBox field = (TextBox)Field(dialog, box);
            field.Text = text;
            dialog.ValidateChildren();
            Assert.Equal("1", field.Text);
            Assert.Equal(message, messages.Last());
        }

        [Fact]
        public void ResistanceMeasureFromDialogWritesRowsWithSampleInfo()
        {
            // Sample 1's name, accepted with the dialog's OK, must reach the data file's INFO
            // lines.
            SampleConfigurationDlg samples = Open<SampleConfigurationDlg>("Sample Configuration...");
            ((TextBox[])Field(samples, "sampleBox"))[0].Text = "Film A";
            samples.AcceptButton.PerformClick();
            Assert.False(samples.Visible);
            SimpleResistanceDialog resistance = Open<SimpleResistanceDialog>("Resistance...");
            ((TextBox[])Field(resistance, "avgTimeBox"))[0].Text = "0.1";

            // Runs with the 0.1 averaging time set above; Measure returns once the button is back
            // to Measure.
            Measure((Button)Field(resistance, "okButton"));

            // The row is awaited for up to 5 seconds after the button resets.
            Assert.True(Pump(() => DataRows().Length >= 1, 5));
            Assert.Contains("INFO, SAMPLE1, Film A", File.ReadAllLines(DataFile));
            Assert.Equal(0, ((ProgressBar)Field(resistance, "measureProgress")).Value);
        }

        [Fact]
        public void IVMeasureLogsTheMapFileAndMaskChosenInDataLogging()
        {
            // Two items of node 5; the chooser below checks only the second.
            File.WriteAllLines("map.qmap", new[] { "Channel1 = 5, 0x2001, 0x01, FLT, Controller T (K)", "Channel2 = 5, 0x2001, 0x01, FLT, Inverted T (K)" });
            IVDialog iv = Open<IVDialog>("I-V...");
            // Plays the user in QmapDlg: on the first tick that finds the dialog visible, it types
            // the path, lists and checks the second item, and accepts.
            Timer chooser = new Timer();
            chooser.Tick += (s, e) =>
            {
                QmapDlg map = Application.OpenForms.OfType<QmapDlg>().SingleOrDefault(f => f.Visible);
                if (map == null)
                    return;
                // Stopped first, so no later tick fills or accepts the dialog again.
                chooser.Stop();
                ((TextBox)Field(map, "pathBox")).Text = Path.GetFullPath("map.qmap");
                // ListItems is private; it is invoked directly to fill itemsBox from the path just
                // typed, so the item can then be checked.
                map.GetType().GetMethod("ListItems", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(map, null);
                ((CheckedListBox)Field(map, "itemsBox")).SetItemChecked(1, true);
                map.AcceptButton.PerformClick();
            };
            chooser.Start();
            ((Button)Field(iv, "dataLoggingButton")).PerformClick();

            Measure((Button)Field(iv, "okButton"));

            object measure = Field(iv, "measure");
            Assert.Equal(Path.GetFullPath("map.qmap"), measure.GetType().GetProperty("MapFile").GetValue(measure));
            // Only item index 1 is checked, and the mask is expected to be 1 << 1 = 2.
            Assert.Equal(2, measure.GetType().GetProperty("DataMask").GetValue(measure));
            Assert.True(Pump(() => DataRows().Length >= 1, 5));
            // The header carries the map items' labels after the time stamp and temperature
            // columns.
            Assert.Contains(File.ReadAllLines(DataFile), l => l.StartsWith("Time Stamp (sec),Temperature (K),Controller T (K),Inverted T (K),"));
            // 295.5 is the value the declared bus holds for node 5's item, as HardwareTests also
            // expects.
            Assert.StartsWith("0,300,295.5,", DataRows().Last());
        }

        [Fact]
        public void DVDIMeasureFromDialogWritesRowsUntilStopped()
        {
            DVDIDialog dvdi = Open<DVDIDialog>("dV/dI...");
            ((TextBox)Field(dvdi, "tbAvgTime")).Text = "0.5";

            // With stop set, Stop is clicked after the first row; the run must then end with its
            // rows kept and its state reset.
            Measure((Button)Field(dvdi, "okButton"), true);

            Assert.True(DataRows().Length >= 1);
            Assert.Equal(0, ((ProgressBar)Field(dvdi, "measureProgress")).Value);
            Assert.False((bool)Field(dvdi, "measuring"));
        }

        [Fact]
        public void IVMeasureKeepsTheOtherChannelsGain()
        {
            IVDialog iv = Open<IVDialog>("I-V...");
            ((RadioButton)Field(iv, "rbSample2Select")).Checked = true;
            ((ComboBox)Field(iv, "gainBox")).SelectedIndex = 3;
            ((RadioButton)Field(iv, "rbSample1Select")).Checked = true;

            // Channel 2's gain box was set to index 3 before channel 1 was chosen again. After the
            // channel-1 measure, index 1's PGA and module gains are expected to be 1 and 1.
            Measure((Button)Field(iv, "okButton"));

            MeasureParamsBase measure = (MeasureParamsBase)Field(iv, "measure");
            Assert.Equal(new[] { 1, 1 }, new[] { measure.get_PGAGain(1), measure.get_ModuleGain(1) });
        }

        [Fact]
        public void ChoosingAChannelShowsItsSettingsUnchanged()
        {
            // Both dialogs keep settings per channel in their measure object; switching to channel
            // 1 and back must show channel 2's earlier choices again, unchanged.
            foreach (Form dialog in new Form[] { Open<IVDialog>("I-V..."), Open<DVDIDialog>("dV/dI...") })
            {
                ((RadioButton)Field(dialog, "rbSample2Select")).Checked = true;
                ((ComboBox)Field(dialog, "cbWiring")).SelectedIndex = 1;
                ((ComboBox)Field(dialog, "gainBox")).SelectedIndex = 3;
                ((ComboBox)Field(dialog, "cbFreq")).SelectedIndex = 2;
                MeasureParamsBase measure = (MeasureParamsBase)Field(dialog, "measure");
                // Taken as stored right after the frequency choice, so the check below needs no
                // table of frequencies.
                float frequency = measure.get_Frequency(1);

                ((RadioButton)Field(dialog, "rbSample1Select")).Checked = true;
                ((RadioButton)Field(dialog, "rbSample2Select")).Checked = true;

                // Index 1 is channel 2 here: preamp config 2 and gains of 1 and 1 are the values
                // these selections are expected to leave.
                Assert.Equal(new[] { 2f, 1f, 1f, frequency }, new[] { measure.get_PreampConfig(1), measure.get_PGAGain(1), measure.get_ModuleGain(1), measure.get_Frequency(1) });
            }
        }

        [Fact]
        public void DVDIStepsAndTwoWireOffsetStayWithinTheirLimits()
        {
            DVDIDialog dvdi = Open<DVDIDialog>("dV/dI...");
            TextBox stepSize = (TextBox)Field(dvdi, "tbStepSize");
            TextBox offset = (TextBox)Field(dvdi, "tbDCPeak");
            string peak = offset.Text;
            // Focusing the box and then moving focus to another one makes the step size box
            // validate, as a user leaving it would.
            stepSize.Focus();
            stepSize.Text = "1000";
            ((TextBox)Field(dvdi, "tbAvgTime")).Focus();
            // The step size of 1000 is expected to set the step count to 1 and the step size to
            // the offset box's value.
            Assert.Equal("1", ((TextBox)Field(dvdi, "tbSteps")).Text);
            Assert.Equal(peak, stepSize.Text);

            ((ComboBox)Field(dvdi, "cbWiring")).SelectedIndex = 1;
            // Wiring index 1 brings the offset to 10, both in the box and in channel 0's DC
            // amplitude.
            Assert.Equal("10", offset.Text);
            Assert.Equal(10f, ((MeasureParamsBase)Field(dvdi, "measure")).get_DCAmplitude(0));
        }

        [Fact]
        public void SetupWizardGoesOnePageAtATime()
        {
            // Created directly, not from a menu; using disposes it.
            using (MeasurementSetupWizard wizard = new MeasurementSetupWizard())
            {
                wizard.Show();
                Button next = (Button)Field(wizard, "btnNext");
                Control.ControlCollection page = ((GroupBox)Field(wizard, "gbWizardMain")).Controls;
                // The first Next shows a page whose first control is a check box. Once that box is
                // checked, Next keeps it as the page's only control. Previous then shows a single
                // CHOOSE WISELY! control, and two more Nexts show a single again control.
                next.PerformClick();
                CheckBox choice = (CheckBox)page[0];
                choice.Checked = true;

                next.PerformClick();
                Assert.Same(choice, page.Cast<Control>().Single());
                ((Button)Field(wizard, "btnPrev")).PerformClick();
                Assert.Equal("CHOOSE WISELY!", page.Cast<Control>().Single().Text);
                next.PerformClick();
                next.PerformClick();
                Assert.Equal("again", page.Cast<Control>().Single().Text);
            }
        }

        [Fact]
        public void PolarDisplayZoomsByTheDragsRatioOfDistances()
        {
            using (PolarDisplay polar = new PolarDisplay { Size = new System.Drawing.Size(200, 200) })
            {
                // Centre (100, 100): 30 px out to 90 px makes the scale 3 -> 9, then 90 -> 60 px 9 -> 6.
                foreach (int[] drag in new[] { new[] { 130, 190 }, new[] { 190, 160 } })
                {
                    // Invoking Control's protected handlers on the display runs the display's
                    // overrides by virtual dispatch. Each drag is a press at drag[0], then a move
                    // and a release at drag[1], all on the centre row y = 100.
                    foreach (string handler in new[] { "OnMouseDown", "OnMouseMove", "OnMouseUp" })
                        typeof(Control).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(polar,
                            new object[] { new MouseEventArgs(MouseButtons.Left, 1, handler == "OnMouseDown" ? drag[0] : drag[1], 100, 0) });
                }
                Assert.Equal(6f, (float)Field(polar, "rScale"), 3);
            }
        }

        [Fact]
        public void MeasureButtonWaitsWhileItsRequestIsQueued()
        {
            Button iv = (Button)Field(Open<IVDialog>("I-V..."), "okButton");
            Button dvdi = (Button)Field(Open<DVDIDialog>("dV/dI..."), "okButton");

            // The I-V request sets the module up for some seconds; the dV/dI one waits behind it.
            iv.PerformClick();
            // Lets the I-V request start before the dV/dI one is queued.
            Application.DoEvents();
            dvdi.PerformClick();
            // Pumps messages for 2 seconds with no condition; the dV/dI button must then still
            // read Measure and be disabled while it waits.
            Pump(() => false, 2);
            Assert.Equal("Measure", dvdi.Text);
            Assert.False(dvdi.Enabled);

            // Once the I-V setup is done the dV/dI measure starts; stopping it must leave both
            // buttons reset.
            Assert.True(Pump(() => dvdi.Text == "Stop" && dvdi.Enabled));
            dvdi.PerformClick();
            Assert.True(Pump(() => dvdi.Text == "Measure" && dvdi.Enabled && iv.Text == "Measure" && iv.Enabled));
        }
    }
}
