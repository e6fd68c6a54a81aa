using System;
using System.Globalization;

namespace ETOOption
{
    public partial class StatusCalculator
    {
        /// <summary>
        /// Reads the module's status word into the status box, as hexadecimal, and translates it.
        /// </summary>
        private unsafe void queryButton_Click(object sender, EventArgs e)
        {
            int status = 0;
            if (RetrieveCurrentStatus(&status))
            {
                statusBox.Text = string.Format("0x{0:X4}", status);
                TranslateStatusWord();
            }
            else
            {
                resultBox.Text = "The module's status could not be read.";
            }
        }

        /// <summary>
        /// Writes the meaning of each bit of the status box's word into the result box. The word
        /// may be typed as decimal or, with a leading 0x, as hexadecimal.
        /// </summary>
        private void TranslateStatusWord()
        {
            string text = statusBox.Text.Trim();
            int word;
            bool valid = text.StartsWith("0x", StringComparison.OrdinalIgnoreCase)
                ? int.TryParse(text.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out word)
                : int.TryParse(text, out word);
            if (!valid)
            {
                resultBox.Text = "The status word must be a decimal or 0x hexadecimal number.";
                return;
            }
            string result = string.Format("Status word {0:D} (0x{0:X4})\n", word);
            for (int bit = 0; bit < 32; bit++)
            {
                if ((word & (1 << bit)) != 0)
                {
                    result += string.Format("Bit {0:D} (0x{1:X}) set\n", bit, 1 << bit);
                }
            }
            resultBox.Text = word == 0 ? result + "No bits set" : result;
        }
    }
}
