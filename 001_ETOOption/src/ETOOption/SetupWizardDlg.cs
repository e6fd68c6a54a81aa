/*
 * Builds a fixed wizard dialog: a panel holding an empty group box, a Back button that starts
 * disabled and a Next button whose click handler is empty. The dialog is kept out of the taskbar.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;

namespace ETOOption
{
    public class SetupWizardDlg : ETOBaseForm
    {
        private Panel panel1;

        private Button button1;

        private Button button2;

        private GroupBox groupBox1;

        private System.ComponentModel.Container components;

        private void InitializeComponent()
        {
            this.panel1 = new Panel();
            this.groupBox1 = new GroupBox();
            this.button2 = new Button();
            this.button1 = new Button();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            this.panel1.BackColor = SystemColors.Control;
            this.panel1.Controls.Add(this.groupBox1);
            this.panel1.Controls.Add(this.button2);
            this.panel1.Controls.Add(this.button1);
            this.panel1.Location = new Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new Size(511, 274);
            this.panel1.TabIndex = 0;
            this.groupBox1.Location = new Point(14, 14);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new Size(483, 214);
            this.groupBox1.TabIndex = 2;
            this.groupBox1.TabStop = false;
            this.button2.Enabled = false;
            this.button2.Location = new Point(287, 238);
            this.button2.Name = "button2";
            this.button2.Size = new Size(75, 23);
            this.button2.TabIndex = 1;
            this.button2.Text = "<< Back";
            this.button2.UseVisualStyleBackColor = true;
            this.button1.Location = new Point(403, 238);
            this.button1.Name = "button1";
            this.button1.Size = new Size(75, 23);
            this.button1.TabIndex = 0;
            this.button1.Text = "Next >>";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += this.button1_Click;
            base.AutoScaleDimensions = new SizeF(6f, 13f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(511, 273);
            base.Controls.Add(this.panel1);
            base.Name = "SetupWizardDlg";
            this.Text = "Setup Interview Wizard";
            this.panel1.ResumeLayout(false);
            base.ShowInTaskbar = false;
            this.ResumeLayout(false);
        }

        public SetupWizardDlg()
        {
            // If InitializeComponent throws, the flag stays false and Dispose(true) releases
            // whatever was built before the exception propagates.
            bool constructed = false;
            try
            {
                InitializeComponent();
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    Dispose(true);
                }
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The finally makes base.Dispose run even when disposing the components container
                // throws.
                try
                {
                    ReleaseComponents();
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

        private void ReleaseComponents()
        {
            System.ComponentModel.Container container = components;
            if (container != null)
            {
                container.Dispose();
            }
        }

        private void button1_Click(object sender, EventArgs e)
        {
        }
    }
}
