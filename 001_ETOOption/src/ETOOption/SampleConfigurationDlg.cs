namespace ETOOption
{
    /// <summary>
    /// Sample configuration dialog: which samples are installed on the option's channels.
    /// </summary>
    public class SampleConfigurationDlg : ETOBaseForm
    {
        public SampleConfigurationDlg()
        {
            Text = "Sample Configuration";
            ShowInTaskbar = false;
        }
    }
}
