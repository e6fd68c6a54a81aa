namespace ETOOption
{
    /// <summary>
    /// The sample installation wizard: the setup interview wizard shell.
    /// </summary>
    public class SampleInstallationWizard : SetupWizardDlg
    {
    }
}
