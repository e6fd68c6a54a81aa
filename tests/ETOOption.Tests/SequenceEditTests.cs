/*
 * Edits ETO sequence commands as the host's editor would. Each test takes the measure handle the
 * host gives for a command line and often loads that line into a sequence item with
 * ParseCommandString. It then opens the option's editor through Edit and compares what
 * GetFileString writes afterwards. EditSeqCommand blocks in the editor's modal loop, so the user's
 * part runs from a WinForms timer ticking inside that loop and is posted to the editor once with
 * BeginInvoke. The same timer closes each message box and adds its text to messages. The expected
 * results have Edit return 0 when OK closes the editor and 1 when Cancel does.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ETOHost;
using Xunit;

namespace ETOOption.Tests
{
    /// <summary>
    /// Editing sequence commands as the host's sequence editor does (EditSeqCommand, then
    /// GetFileString), with a timer playing the user in the option's modal editor.
    /// </summary>
    public class SequenceEditTests : IDisposable
    {
        /// <summary>
        /// A field initializer, so the folder setup is done before the constructor installs the
        /// host.
        /// </summary>
        private readonly OptionJobTests fixture = new OptionJobTests();
        private readonly HostForm host;
        private readonly List<string> messages = new List<string>();

        public SequenceEditTests()
        {
            host = fixture.Install();
        }

        public void Dispose()
        {
            fixture.Dispose();
        }

        /// <summary>
        /// Calls EditSeqCommand on the host's thread; meanwhile a timer starts user on the editor once
        /// it is up, and closes each message box, noting its text (Mono keeps it in msgbox_text).
        /// </summary>
        private int Edit(int hMeasure, int hSeqCmd, Action<Form> user)
        {
            // Limits the user's part to one start, though the editor stays up across many ticks.
            bool started = false;
            using (Timer timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    // Only a visible box is closed, at most one per tick.
                    Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm" && f.Visible);
                    if (box != null)
                    {
                        messages.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                        box.Close();
                    }
                    // The last visible modal form that is not a message box is taken as the
                    // editor.
                    Form editor = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible && f.GetType().Name != "MessageBoxForm");
                    if (editor != null && !started)
                    {
                        started = true;
                        // Out of the tick, which Mono does not re-enter: the timer must keep
                        // running while a message box is up.
                        editor.BeginInvoke(user, editor);
                    }
                };
                // Started before the blocking call, because its ticks are what drive the editor;
                // using disposes it once EditSeqCommand returns.
                timer.Start();
                return host.Option.EditSeqCommand(hMeasure, hSeqCmd);
            }
        }

        /// <summary>
        /// The user's part: sets the named control as typing or clicking would, then presses OK or
        /// Cancel (leaving the control, so that it is validated).
        /// </summary>
        private static Action<Form> Set(string control, object value, bool ok)
        {
            return form =>
            {
                // Find searches nested containers, and Single throws unless exactly one control
                // has the name.
                Control c = form.Controls.Find(control, true).Single();
                // Focused first, so that when Press moves focus to the button, this control is
                // validated as leaving it would.
                c.Focus();
                if (c is TextBox)
                    c.Text = (string)value;
                else if (c is ComboBox)
                    ((ComboBox)c).SelectedIndex = (int)value;
                else
                    ((RadioButton)c).Checked = (bool)value;
                Press((Button)(ok ? form.AcceptButton : form.CancelButton));
            };
        }

        private static void Press(Button button)
        {
            // Focus before the click, so the control being left validates before OK or Cancel
            // acts.
            button.Focus();
            button.PerformClick();
        }

        public static IEnumerable<object[]> Commands()
        {
            // a line, the control the user changes and its new value, what OK gives from the
            // prototype and from the line
            yield return new object[] { "ETODF 'C:\\QdVersaLab\\Data\\ETO\\run.dat' 0 Title", "rbAppendToFile", true,
                "ETODF 'C:\\QdVersaLab\\default.dat' 1 Untitled", "ETODF 'C:\\QdVersaLab\\Data\\ETO\\run.dat' 1 Title" };
            // Choosing index 5 in cbMainCh1 is expected to cut the resistance line short, giving
            // the same line from the prototype as from the full line.
            yield return new object[] { "ETOR 'C:\\QdVersaLab\\default_ETO.qmap' 0 3 5 0 1 10 1.00 0 1 0 0 0 0", "cbMainCh1", 5,
                "ETOR 'C:\\QdVersaLab\\default_ETO.qmap' 0 5 0", "ETOR 'C:\\QdVersaLab\\default_ETO.qmap' 0 5 0" };
            yield return new object[] { "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 1 0 1 0 0 0 100 50 0 4 10 0", "tbSteps", "20",
                "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 1 0 1 0 0 0 100 50 0 4 20 0", "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 1 0 1 0 0 0 100 50 0 4 20 0" };
            yield return new object[] { "ETOIV 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 10 10 0 1 0 1 0 0 0 0 0", "tbSweepCount", "3",
                "ETOIV 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 10 10 0 3 0 1 0 0 0 0 0", "ETOIV 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 10 10 0 3 0 1 0 0 0 0 0" };
            // The comment command keeps only its quoted text.
            yield return new object[] { "ETOLC 'a comment'", "titleBox", "cooled to 10 K", "ETOLC 'cooled to 10 K'", "ETOLC 'cooled to 10 K'" };
        }

        [Theory]
        [MemberData(nameof(Commands))]
        public void EditingACommandTakesTheChangeOnOkOnly(string line, string control, object value, string fromPrototype, string fromLine)
        {
            int hMeasure = host.MeasureHandle(line);

            // An hSeqCmd of 0 edits a new command made from the prototype; the new item is then
            // found with GetClassItem(hMeasure, 0, 0).
            Assert.Equal(0, Edit(hMeasure, 0, Set(control, value, true)));
            int hNew = host.Option.GetClassItem(hMeasure, 0, 0);
            Assert.Equal(fromPrototype, host.Option.GetFileString(hMeasure, hNew));

            // The same call gives that item again, and the line is then loaded into it.
            int hSeq = host.Option.GetClassItem(hMeasure, 0, 0);
            host.Option.ParseCommandString(hMeasure, hSeq, line);
            // Cancel must return 1 and leave the loaded line as it was; OK then returns 0 with the
            // change taken in.
            Assert.Equal(1, Edit(hMeasure, hSeq, Set(control, value, false)));
            Assert.Equal(line, host.Option.GetFileString(hMeasure, hSeq));
            Assert.Equal(0, Edit(hMeasure, hSeq, Set(control, value, true)));
            Assert.Equal(fromLine, host.Option.GetFileString(hMeasure, hSeq));
        }

        public static IEnumerable<object[]> TwoChannelLines()
        {
            // channel 2 in 4-wire with a high range (and, for I-V, drive feedback off), at a
            // frequency other than the first; then channel 1 in 2-wire, which the editor opens on
            yield return new object[] { "ETOIV 'C:\\QdVersaLab\\default_ETO.qmap' 0 1 1 10 0 1 0 3 1 0 0 0 1",
                "ETOIV 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 1 10 0 1 0 2 0 0 0 1 1" };
            yield return new object[] { "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 1 2 30 0 1 0 3 1 0 0 100 50 0 4 10 0",
                "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 1 0 2 0 0 0 100 5 0 4 10 1" };
        }

        [Theory]
        [MemberData(nameof(TwoChannelLines))]
        public void ChoosingTheOtherChannelShowsItsSettingsUnchanged(string channel2, string channel1)
        {
            int hMeasure = host.MeasureHandle(channel2);
            int hSeq = host.Option.GetClassItem(hMeasure, 0, 0);
            // Parsed twice into one item: channel 2's line first, then channel 1's, which is the
            // channel the editor opens on.
            host.Option.ParseCommandString(hMeasure, hSeq, channel2);
            host.Option.ParseCommandString(hMeasure, hSeq, channel1);

            Assert.Equal(0, Edit(hMeasure, hSeq, Set("rbSample2Select", true, true)));
            // After switching to channel 2 and pressing OK, the item must write channel 2's line
            // exactly, so neither the second parse nor the switch may change channel 2's settings.
            Assert.Equal(channel2, host.Option.GetFileString(hMeasure, hSeq));
        }

        [Theory]
        [InlineData("cbCh1Wiring", "ETOR 'C:\\QdVersaLab\\default_ETO.qmap' 0 3 5 0 5 10 1.00 0 2 0 0 1 3 5 0 10 10 1.00 0 1 0 0 0")]
        [InlineData("cbCh2Wiring", "ETOR 'C:\\QdVersaLab\\default_ETO.qmap' 0 3 5 0 10 10 1.00 0 1 0 0 0 3 5 0 5 10 1.00 0 2 0 0 1")]
        public void TwoWireWiringCutsTheAmplitudeToFiveVolts(string wiring, string after)
        {
            // Two channel groups, both with amplitude 10. Wiring index 1 on one channel is
            // expected to change only that channel's group: its 10 becomes 5, and two other fields
            // change as the expected lines show.
            const string line = "ETOR 'C:\\QdVersaLab\\default_ETO.qmap' 0 3 5 0 10 10 1.00 0 1 0 0 0 3 5 0 10 10 1.00 0 1 0 0 0";
            int hMeasure = host.MeasureHandle(line);
            int hSeq = host.Option.GetClassItem(hMeasure, 0, 0);
            host.Option.ParseCommandString(hMeasure, hSeq, line);

            Assert.Equal(0, Edit(hMeasure, hSeq, Set(wiring, 1, true)));
            Assert.Equal(after, host.Option.GetFileString(hMeasure, hSeq));
        }

        [Fact]
        public void ADCOffsetBelowTwiceTheACAmplitudeIsRaisedToTwiceIt()
        {
            const string line = "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 1 0 1 0 0 0 100 50 0 4 10 0";
            int hMeasure = host.MeasureHandle(line);
            int hSeq = host.Option.GetClassItem(hMeasure, 0, 0);
            host.Option.ParseCommandString(hMeasure, hSeq, line);
            // What the offset box holds right after the refused OK.
            string corrected = null;

            Edit(hMeasure, hSeq, form =>
            {
                // 3 is below 4.00, which is twice the AC amplitude of 2 that the expected value
                // implies, so OK shows the message and raises the box; 50 is then typed and Cancel
                // pressed.
                Set("tbDCPeak", "3", true)(form);
                Control offset = form.Controls.Find("tbDCPeak", true).Single();
                corrected = offset.Text;
                offset.Text = "50";
                Press((Button)form.CancelButton);
            });

            // Exactly one message box was shown.
            Assert.Equal(new[] { "DC Amplitude must be set to at least 2x AC Amplitude." }, messages);
            Assert.Equal("4.00", corrected);
        }

        [Fact]
        public void NewDataFileEditorShowsItsTitleBox()
        {
            // Edits a new data file command; the title box and label3 must lie inside the editor's
            // client area.
            int hMeasure = host.MeasureHandle("ETODF");
            Rectangle client = Rectangle.Empty;
            Rectangle[] title = null;

            Edit(hMeasure, 0, form =>
            {
                client = form.ClientRectangle;
                // Bounds are read while the editor is up, before Cancel closes it.
                title = new[] { "titleBox", "label3" }.Select(name => form.Controls.Find(name, true).Single().Bounds).ToArray();
                Press((Button)form.CancelButton);
            });
            Assert.All(title, bounds => Assert.True(client.Contains(bounds), bounds + " lies outside " + client));
        }

        public static IEnumerable<object[]> InvalidValues()
        {
            // a line, the box and the invalid text, the editor's message, the line after OK
            yield return new object[] { "ETOR 'C:\\QdVersaLab\\default_ETO.qmap' 0 3 5 0 1 10 1.00 0 1 0 0 0 0", "measureCountCh1", "-3",
                "Measure count must be positive.", "ETOR 'C:\\QdVersaLab\\default_ETO.qmap' 0 3 1 0 1 10 1.00 0 1 0 0 0 0" };
            // The expected lines hold 1 where a refused value was typed, even where the loaded
            // line had 2.
            yield return new object[] { "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 2 0 1 0 0 0 100 50 0 4 10 0", "tbAvgTime", "abc",
                "Averaging time must be a numeric value.", "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 1 0 1 0 0 0 100 50 0 4 10 0" };
            yield return new object[] { "ETOIV 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 10 10 0 2 0 1 0 0 0 0 0", "tbSweepCount", "0",
                "Sweep count must be an integer value greater than zero.", "ETOIV 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 10 10 0 1 0 1 0 0 0 0 0" };
            yield return new object[] { "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 1 0 1 0 0 0 100 50 0 4 10 0", "tbSteps", "0",
                "Step count must be a non-zero integer value.", "ETODVDI 'C:\\QdVersaLab\\default_ETO.qmap' 0 0 2 10 0 1 0 1 0 0 0 100 50 0 4 1 0" };
        }

        [Theory]
        [MemberData(nameof(InvalidValues))]
        public void AnInvalidValueIsRefusedAsTheEditorSays(string line, string box, string text, string message, string after)
        {
            int hMeasure = host.MeasureHandle(line);
            int hSeq = host.Option.GetClassItem(hMeasure, 0, 0);
            host.Option.ParseCommandString(hMeasure, hSeq, line);
            bool refused = false;

            // OK is refused while the message is up; the user presses it again.
            int result = Edit(hMeasure, hSeq, form =>
            {
                Set(box, text, true)(form);
                // The message box was shown and closed inside Set's OK press, so the editor still
                // being visible here means that OK was refused.
                refused = form.Visible;
                // A second OK, with the box now holding its fallback value, closes the editor.
                Press((Button)form.AcceptButton);
            });

            Assert.Equal(new[] { message }, messages);
            Assert.True(refused);
            // 0: the editor closed with OK.
            Assert.Equal(0, result);
            Assert.Equal(after, host.Option.GetFileString(hMeasure, hSeq));
        }
    }
}
