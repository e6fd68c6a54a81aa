namespace ETOOption
{
    /// <summary>
    /// Resistance measurement dialog with every setting, shown while the advanced item is checked.
    /// </summary>
    public class ResistanceMeasurementDlg : ETOBaseForm
    {
        public ResistanceMeasurementDlg()
        {
            Text = "Resistance (Advanced)";
            ShowInTaskbar = false;
        }
    }
}
