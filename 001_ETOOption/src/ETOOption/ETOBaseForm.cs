using System.Windows.Forms;
using ElectricalTransport;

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

        /// <summary>
        /// Starts a measurement dialog's run: it logs the map file and mask chosen in qdlg into a
        /// new data file, which later writes append to.
        /// </summary>
        protected static void RunLoggedMeasure(MeasureParamsBase measure, QmapDlg qdlg)
        {
            measure.MapFile = qdlg.MapFilePath;
            measure.DataMask = qdlg.DataMask;
            ACTApplication app = ACTApplication.Instance();
            app.logger.RequestNewFile();
            app.logger.appendToExisting = true;
            measure.AutoSave = true;
            measure.RunMeasure();
        }
    }
}
