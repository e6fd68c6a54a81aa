/*
 * Shows a fixed-size, topmost dialog that edits LogCommentParams.LogComment through a data binding
 * on its text box. BindMeasure attaches the parameter object, the Ok and Cancel buttons close the
 * dialog with the matching DialogResult, and Help opens the option manual. The file dialog starts
 * in ETOOptionInterface.baseDirectory, which is set only after InitializeComponent has created it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace ETOOption
{
	public class LogCommentDlg : System.Windows.Forms.Form
	{
		private System.Windows.Forms.OpenFileDialog openFileDialog1;
		private LogCommentParams command;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.TextBox commentBox;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Button helpButton;
        private System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.Button okButton;
        private System.ComponentModel.Container components;

		/// <summary>
		/// SecondaryInitialization must run after InitializeComponent, because it configures the
		/// file dialog that InitializeComponent creates. A throw from either one disposes the form
		/// before the exception propagates.
		/// </summary>
		public LogCommentDlg()
		{
            bool constructed = false;
            try
            {
                this.InitializeComponent();
                this.SecondaryInitialization();
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    base.Dispose(true);
                }
            }
		}


		/// <summary>
		/// Stores the cast result even when it is null, so another params type clears command and
		/// returns false without binding. A LogCommentParams gets a binding that writes every text
		/// change into LogComment immediately.
		/// </summary>
		public bool BindMeasure(CommandParamsBase rMeasure)
		{
			LogCommentParams measure;
			bool bound = false;
			measure = rMeasure as LogCommentParams ;
			this.command = measure;
			if (measure != null)
			{
				bound = true;
				this.commentBox.DataBindings.Add(
					"Text", measure, "LogComment", false,
					System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged);
			}
			return bound;
		}

		public void BrowseFile()
		{
            string[] parts; 

			string fileName;
			if (this.openFileDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
			{
				fileName = this.openFileDialog1.FileName;
				
                // Rejoins every backslash-separated segment except the last, so "C:\data\run.dat"
                // gives "C:\data\". A name with no backslash gives an empty path.
                parts = fileName.Split('\\');
                string path = "";
				for (int i = 0; i < parts.Length - 1; i++)
				{
					path = string.Concat(path, string.Concat(parts[i], "\\"));
				}
			}
		}

		private void SecondaryInitialization()
		{
			this.openFileDialog1.InitialDirectory = ETOOptionInterface.baseDirectory;
		}


		private void DisposeComponents()
		{
			if (this.components != null)
			{
				this.components.Dispose();
			}
		}

		private void InitializeComponent()
		{
            this.panel1 = new System.Windows.Forms.Panel();
            this.helpButton = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.commentBox = new System.Windows.Forms.TextBox();
            this.cancelButton = new System.Windows.Forms.Button();
            this.okButton = new System.Windows.Forms.Button();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.SystemColors.Control;
            this.panel1.Controls.Add(this.helpButton);
            this.panel1.Controls.Add(this.label3);
            this.panel1.Controls.Add(this.commentBox);
            this.panel1.Controls.Add(this.cancelButton);
            this.panel1.Controls.Add(this.okButton);
            this.panel1.Location = new System.Drawing.Point(3, 3);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(309, 104);
            this.panel1.TabIndex = 0;
            // 
            // helpButton
            // 
            this.helpButton.Location = new System.Drawing.Point(243, 73);
            this.helpButton.Name = "helpButton";
            this.helpButton.Size = new System.Drawing.Size(56, 23);
            this.helpButton.TabIndex = 10;
            this.helpButton.Text = "Help";
            this.helpButton.UseVisualStyleBackColor = true;
            this.helpButton.Click += new System.EventHandler(this.helpButton_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(13, 10);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(268, 13);
            this.label3.TabIndex = 2;
            this.label3.Text = "Enter a comment to be appended to the current datafile";
            this.label3.Click += new System.EventHandler(this.label3_Click);
            // 
            // commentBox
            // 
            this.commentBox.Location = new System.Drawing.Point(13, 35);
            this.commentBox.Name = "titleBox";
            this.commentBox.Size = new System.Drawing.Size(286, 20);
            this.commentBox.TabIndex = 5;
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(181, 73);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(56, 23);
            this.cancelButton.TabIndex = 9;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.UseVisualStyleBackColor = true;
            // 
            // okButton
            // 
            this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okButton.Location = new System.Drawing.Point(119, 73);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(56, 23);
            this.okButton.TabIndex = 8;
            this.okButton.Text = "Ok";
            this.okButton.UseVisualStyleBackColor = true;
            this.okButton.Click += new System.EventHandler(this.okButton_Click);
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.CheckFileExists = false;
            this.openFileDialog1.CheckPathExists = false;
            this.openFileDialog1.DefaultExt = "dat";
            this.openFileDialog1.FileName = "openFileDialog1";
            this.openFileDialog1.Filter = "Data file (*.dat)|*.dat";
            this.openFileDialog1.FileOk += new System.ComponentModel.CancelEventHandler(this.openFileDialog1_FileOk);
            // 
            // LogCommentDlg
            // 
            this.AcceptButton = this.okButton;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(314, 110);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "LogCommentDlg";
            this.ShowInTaskbar = false;
            this.Text = "LogCommentDlg";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.LogCommentDlg_Load);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);

		}

        private void browseButton_Click(object sender, EventArgs e)
        {
            this.BrowseFile();
        }


        private void okButton_Click(object sender, System.EventArgs e)
        {

        }


        /// <summary>
        /// Opens the compiled help file under baseDirectory at the "New Data File" entry of its
        /// keyword index.
        /// </summary>
        private void helpButton_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.Help.ShowHelp(this, ETOOptionInterface.baseDirectory + "\\MultiVu\\qm10 Electrical Transport Option Manual.chm", System.Windows.Forms.HelpNavigator.KeywordIndex, "New Data File");
        }


		private void openFileDialog1_FileOk(object sender, CancelEventArgs e)
		{

		}

        private void label3_Click(object sender, EventArgs e)
        {

        }

        private void LogCommentDlg_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// The components container is disposed first, and the finally still disposes the form if
        /// that step throws.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                try
                {
                    this.DisposeComponents();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                base.Dispose(false);
            }
        }
    }
}
