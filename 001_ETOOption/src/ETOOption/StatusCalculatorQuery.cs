using System;

namespace ETOOption
{
    public partial class StatusCalculator
    {
        /// <summary>
        /// Reads the module's status word into the status box.
        /// </summary>
        private void queryButton_Click(object sender, EventArgs e)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the meaning of each bit of the status box's word into the result box.
        /// </summary>
        private void TranslateStatusWord()
        {
            throw new NotImplementedException();
        }
    }
}
