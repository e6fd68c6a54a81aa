/*
 * Adds a two-button channel choice to the base resistance dialog: picking a channel rebinds group
 * 0 to it, and SetRunModes reads the same choice when a run is set up.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// Resistance measurement dialog for ordinary users: a number of measurements on the chosen
    /// channel.
    /// </summary>
    public class SimpleResistanceDialog : ResistanceDialogBase
    {
        private readonly RadioButton rbSample1Select;
        private readonly RadioButton rbSample2Select;

        public SimpleResistanceDialog()
            : base(1, 58, 0)
        {
            GroupBox selectGroup = new GroupBox();
            rbSample1Select = new RadioButton();
            rbSample2Select = new RadioButton();
            selectGroup.Text = "Select";
            selectGroup.Location = new Point(8, 4);
            selectGroup.Size = new Size(258, 48);
            rbSample1Select.Text = "Channel 1";
            rbSample1Select.Location = new Point(8, 18);
            rbSample1Select.Size = new Size(85, 22);
            rbSample2Select.Text = "Channel 2";
            rbSample2Select.Location = new Point(130, 18);
            rbSample2Select.Size = new Size(85, 22);
            // Checked is set before the handlers are attached, so no event fires here; the
            // BindGroup(0, 0) call at the end does the first binding instead.
            rbSample1Select.Checked = true;
            rbSample1Select.CheckedChanged += rbSampleSelect_CheckedChanged;
            rbSample2Select.CheckedChanged += rbSampleSelect_CheckedChanged;
            selectGroup.Controls.Add(rbSample1Select);
            selectGroup.Controls.Add(rbSample2Select);
            Controls.Add(selectGroup);
            Text = "Resistance";
            BindGroup(0, 0);
        }

        private int Channel
        {
            get
            {
                // Maps the buttons to a zero-based channel index: Channel 2 gives 1, anything else
                // 0.
                return rbSample2Select.Checked ? 1 : 0;
            }
        }

        private void rbSampleSelect_CheckedChanged(object sender, EventArgs e)
        {
            // CheckedChanged fires on both buttons when the choice moves, including the one losing
            // its check; only the newly checked button rebinds, so each switch binds once.
            if (((RadioButton)sender).Checked)
            {
                BindGroup(0, Channel);
            }
        }

        /// <summary>
        /// The chosen channel takes its number of measurements; the other one does nothing.
        /// </summary>
        protected override bool SetRunModes()
        {
            measure.HoldParams = false;
            measure.runMode[Channel] = 3;
            // 1 - Channel is the other index: with Channel 1 chosen (index 0), this clears
            // runMode[1].
            measure.runMode[1 - Channel] = 0;
            return true;
        }
    }
}
