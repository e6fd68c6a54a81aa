using System;

namespace ETOOption
{
    public partial class DVDIDialog
    {
        private bool measuring;

        /// <summary>
        /// Creates the dialog's dV/dI measure and binds its settings to the controls.
        /// </summary>
        private void CreateMeasure()
        {
            throw new NotImplementedException();
        }

        private void BindChannel(int ch)
        {
            throw new NotImplementedException();
        }

        private void okButton_Click(object sender, EventArgs e)
        {
            throw new NotImplementedException();
        }
    }

    public partial class DVDISeqDlg
    {
        private void BindChannel(int ch)
        {
            throw new NotImplementedException();
        }

        private void okButton_Click(object sender, EventArgs e)
        {
            throw new NotImplementedException();
        }
    }

    public partial class IVDialog
    {
        private bool measuring;

        /// <summary>
        /// Creates the dialog's I-V measure and binds its settings to the controls.
        /// </summary>
        private void CreateMeasure()
        {
            throw new NotImplementedException();
        }
    }
}
