namespace ETOOption
{
    /// <summary>
    /// Resistance measurement dialog for ordinary users.
    /// </summary>
    public class SimpleResistanceDialog : ETOBaseForm
    {
        public SimpleResistanceDialog()
        {
            Text = "Resistance";
            ShowInTaskbar = false;
        }
    }
}
