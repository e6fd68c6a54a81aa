/*
 * A small form with a status text box, a read-only result box and three buttons. State? calls
 * TranslateStatusWord, Query is wired to queryButton_Click, and Close only hides the form.
 * RetrieveCurrentStatus hands a caller-supplied int pointer to the application's hardware object
 * to fetch a status code. A close that has already been cancelled is turned into hiding, so the
 * same instance stays alive and can be shown again.
 */
using System;
using System.Runtime.ExceptionServices;

namespace ETOOption
{
    /// <summary>
    /// Summary description for StatusCalculator.
    /// </summary>
    public partial class StatusCalculator : ETOBaseForm
    {
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.TextBox statusBox;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.Button closeButton;
        private System.Windows.Forms.Button queryButton;
        private System.Windows.Forms.Button stateButton;
        private System.Windows.Forms.RichTextBox resultBox;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        public StatusCalculator()  {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing ) {
            if (disposing) {
                if(components != null) {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.resultBox = new System.Windows.Forms.RichTextBox();
            this.statusBox = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.closeButton = new System.Windows.Forms.Button();
            this.queryButton = new System.Windows.Forms.Button();
            this.stateButton = new System.Windows.Forms.Button();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.resultBox);
            this.groupBox1.Controls.Add(this.statusBox);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Location = new System.Drawing.Point(5, 4);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(431, 197);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "State";
            // 
            // resultBox
            // 
            this.resultBox.Location = new System.Drawing.Point(146, 28);
            this.resultBox.Name = "resultBox";
            this.resultBox.ReadOnly = true;
            this.resultBox.Size = new System.Drawing.Size(274, 150);
            this.resultBox.TabIndex = 3;
            this.resultBox.Text = "";
            // 
            // statusBox
            // 
            this.statusBox.Location = new System.Drawing.Point(49, 30);
            this.statusBox.Name = "statusBox";
            this.statusBox.Size = new System.Drawing.Size(77, 20);
            this.statusBox.TabIndex = 1;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(14, 33);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(29, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "ETO";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.closeButton);
            this.groupBox2.Controls.Add(this.queryButton);
            this.groupBox2.Controls.Add(this.stateButton);
            this.groupBox2.Location = new System.Drawing.Point(6, 207);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(430, 57);
            this.groupBox2.TabIndex = 1;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Options";
            // 
            // closeButton
            // 
            this.closeButton.Location = new System.Drawing.Point(366, 19);
            this.closeButton.Name = "closeButton";
            this.closeButton.Size = new System.Drawing.Size(54, 23);
            this.closeButton.TabIndex = 2;
            this.closeButton.Text = "Close";
            this.closeButton.UseVisualStyleBackColor = true;
            this.closeButton.Click += new System.EventHandler(this.closeButton_Click);
            // 
            // queryButton
            // 
            this.queryButton.Location = new System.Drawing.Point(160, 19);
            this.queryButton.Name = "queryButton";
            this.queryButton.Size = new System.Drawing.Size(50, 23);
            this.queryButton.TabIndex = 1;
            this.queryButton.Text = "Query";
            this.queryButton.UseVisualStyleBackColor = true;
            this.queryButton.Click += new System.EventHandler(this.queryButton_Click);
            // 
            // stateButton
            // 
            this.stateButton.Location = new System.Drawing.Point(48, 19);
            this.stateButton.Name = "stateButton";
            this.stateButton.Size = new System.Drawing.Size(51, 23);
            this.stateButton.TabIndex = 0;
            this.stateButton.Text = "State?";
            this.stateButton.UseVisualStyleBackColor = true;
            this.stateButton.Click += new System.EventHandler(this.stateButton_Click);
            // 
            // StatusCalculator
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(438, 266);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox1);
            this.Name = "StatusCalculator";
            this.Text = "StatusCalculator";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.StatusCalculator_FormClosing);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);

		}
		#endregion

		private void stateButton_Click(object sender, System.EventArgs e) {
            TranslateStatusWord();
        }

        /// <summary>
        /// Passes the caller's int pointer and true straight to GetACTStatusCode and returns its
        /// boolean result.
        /// </summary>
        private unsafe bool RetrieveCurrentStatus(int* status) {
            return ACTApplication.Instance().ACTHW.GetACTStatusCode(status, true);
        }

        /// <summary>
        /// Hiding rather than closing keeps the form and its controls, so the same instance can be
        /// shown again.
        /// </summary>
        private void closeButton_Click(object sender, System.EventArgs e) {
            this.Visible = false;
        }

        /// <summary>
        /// ETOBaseForm cancels the close, so that the form is only hidden, until the option makes
        /// the form closable on shutdown; then it closes.
        /// </summary>
        private void StatusCalculator_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e) {
            // If the close was not cancelled, nothing is done and the form really closes;
            // otherwise hiding it still takes the form off screen.
            if (!e.Cancel)
                return;
            this.Visible = false;
        }
    }
}
