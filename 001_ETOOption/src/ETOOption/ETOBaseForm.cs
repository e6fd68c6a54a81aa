using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// Base of the option's windows. They live as long as the option: closing one only hides it,
    /// until ACTApplication makes the forms closable on shutdown.
    /// </summary>
    public class ETOBaseForm : Form
    {
        private bool closable = false;

        public bool Closable
        {
            set
            {
                closable = value;
            }
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (!closable)
            {
                e.Cancel = true;
                Visible = false;
            }
            base.OnFormClosing(e);
        }
    }
}
