using System;
using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// Dialog to select the data file for new measurements
    /// </summary>
    public partial class NewDatafileDlg : Form
    {
        /// <summary>
        /// Set by BindMeasure. It stays null when the parameters handed in are not DatafileParams.
        /// </summary>
        private DatafileParams command;

        /// <summary>
        /// Constructor
        /// </summary>
        public NewDatafileDlg()
        {
            InitializeComponent();
            SecondaryInitialization();
        }

        /// <summary>
        /// Bind the dialog controls to the data file parameters
        /// </summary>
        /// <param name="rMeasure">parameters to bind</param>
        /// <returns>true if the parameters are data file parameters</returns>
        public bool BindMeasure(CommandParamsBase rMeasure)
        {
            bool bound = false;

            // For any other parameter type the cast gives null, so no bindings are added and false
            // is returned.
            command = rMeasure as DatafileParams;
            if (command != null)
            {
                bound = true;
                // With OnPropertyChanged, each change to a control reaches the bound parameters at
                // once, not only when OK is pressed.
                pathBox.DataBindings.Add("Text", command, "DatafilePath", false, DataSourceUpdateMode.OnPropertyChanged);
                nameBox.DataBindings.Add("Text", command, "DatafileName", false, DataSourceUpdateMode.OnPropertyChanged);
                titleBox.DataBindings.Add("Text", command, "DatafileTitle", false, DataSourceUpdateMode.OnPropertyChanged);
                // Only the append button is bound. Create-new is its partner in the group, so
                // unchecking append means a new file.
                rbAppendToFile.DataBindings.Add("Checked", command, "AppendToExisting", false, DataSourceUpdateMode.OnPropertyChanged);
            }

            return bound;
        }

        /// <summary>
        /// Let the user pick a data file and split it into path and name
        /// </summary>
        public void BrowseFile()
        {
            openFileDialog1.InitialDirectory = pathBox.Text;
            openFileDialog1.FileName = nameBox.Text;

            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                // Every part but the last is joined back with a trailing backslash. For example,
                // "C:\data\run.dat" gives path "C:\data\" and name "run.dat". A name without a
                // backslash leaves the path empty.
                string[] parts = openFileDialog1.FileName.Split('\\');
                int last = parts.Length - 1;

                string path = "";
                for (int i = 0; i < last; ++i)
                {
                    path += parts[i] + "\\";
                }

                pathBox.Text = path;
                nameBox.Text = parts[last];
            }
        }

        private void SecondaryInitialization()
        {
            // This is the starting folder until a path is bound. BrowseFile replaces it with the
            // path box's text.
            openFileDialog1.InitialDirectory = ETOOptionInterface.baseDirectory;
        }

        private void browseButton_Click(object sender, EventArgs e)
        {
            BrowseFile();
        }

        private void okButton_Click(object sender, EventArgs e)
        {
        }

        private void helpButton_Click(object sender, EventArgs e)
        {
            Help.ShowHelp(this, ETOOptionInterface.baseDirectory + "\\MultiVu\\qm10 Electrical Transport Option Manual.chm", HelpNavigator.KeywordIndex, "New Data File");
        }
    }
}
