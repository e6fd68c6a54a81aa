/*
 * A wizard form that swaps page contents inside one group box, with Prev and Next buttons on a
 * panel beneath it. Each page handler empties the group box, adds that page's controls and rewires
 * the buttons' Click events to the neighbouring pages' handlers. The constructor shows the first
 * page by calling its handler directly, after InitializeComponent has created the buttons it
 * touches.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

/// <summary>
/// Summary description for MeasurementSetupWizard.
/// </summary>

namespace ETOOption
{
	public class MeasurementSetupWizard : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.GroupBox gbWizardMain;
		private System.Windows.Forms.Button btnNext;
		private System.Windows.Forms.Button btnPrev;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public MeasurementSetupWizard()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			// The handler never reads sender or its EventArgs, so passing null here is harmless.
			next_to_base_form_click(this, null);
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()		
		{
			this.panel1 = new System.Windows.Forms.Panel();
			this.btnNext = new System.Windows.Forms.Button();
			this.btnPrev = new System.Windows.Forms.Button();
			this.gbWizardMain = new System.Windows.Forms.GroupBox();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.BackColor = System.Drawing.SystemColors.Control;
			this.panel1.Controls.Add(this.btnNext);
			this.panel1.Controls.Add(this.btnPrev);
			this.panel1.Location = new System.Drawing.Point(2, 2);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(441, 220);
			this.panel1.TabIndex = 0;
			// 
			// btnNext
			// 
			this.btnNext.Location = new System.Drawing.Point(290, 194);
			this.btnNext.Name = "btnNext";
			this.btnNext.Size = new System.Drawing.Size(60, 23);
			this.btnNext.TabIndex = 1;
			this.btnNext.Text = "Next";
			this.btnNext.UseVisualStyleBackColor = true;
			this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
			// 
			// btnPrev
			// 
			this.btnPrev.Enabled = false;
			this.btnPrev.Location = new System.Drawing.Point(224, 194);
			this.btnPrev.Name = "btnPrev";
			this.btnPrev.Size = new System.Drawing.Size(60, 23);
			this.btnPrev.TabIndex = 0;
			this.btnPrev.Text = "Prev";
			this.btnPrev.UseVisualStyleBackColor = true;
			// 
			// gbWizardMain
			// 
			this.gbWizardMain.BackColor = System.Drawing.SystemColors.Window;
			this.gbWizardMain.Location = new System.Drawing.Point(5, 5);
			this.gbWizardMain.Name = "gbWizardMain";
			this.gbWizardMain.Size = new System.Drawing.Size(430, 188);
			this.gbWizardMain.TabIndex = 0;
			this.gbWizardMain.TabStop = false;
			// 
			// MeasurementSetupWizard
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(441, 221);
			this.Controls.Add(this.gbWizardMain);
			this.Controls.Add(this.panel1);
			this.Name = "MeasurementSetupWizard";
			this.Text = "MeasurementSetupWizard";
			this.panel1.ResumeLayout(false);
			this.ShowInTaskbar = false;
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Shows the first page. Prev is disabled because there is no earlier page. Each page
		/// removes the handlers of the page it leaves, so Next and Prev lead only to their page.
		/// </summary>
		private void next_to_base_form_click(object sender, System.EventArgs e)
		{
			btnPrev.Enabled = false;
			// Removing a handler that was never added has no effect, so the first call from the
			// constructor needs no special case.
			btnPrev.Click -= new System.EventHandler(this.next_to_base_form_click);
			btnNext.Click -= new System.EventHandler(this.next_to_form1_click);
			this.SuspendLayout();
			gbWizardMain.SuspendLayout();
			// Removes controls from the end one at a time until none remain; taking the last index
			// each pass keeps RemoveAt in range as the collection shrinks.
			int count = gbWizardMain.Controls.Count;
			if(count > 0)
			{
				do
				{
					gbWizardMain.Controls.RemoveAt(count - 1);					
					count = gbWizardMain.Controls.Count;
				}while(count > 0);
			}
			gbWizardMain.ResumeLayout();
			this.ResumeLayout();

			this.SuspendLayout();
			gbWizardMain.SuspendLayout();
			// A new CheckBox is built each time this page is shown, so a checked state from an
			// earlier visit is not kept.
			CheckBox opt0 = new CheckBox();
			opt0.Text = "CHOOSE WISELY!";
			opt0.Location  = new Point(10,10); 
			gbWizardMain.Controls.Add(opt0);			
			btnNext.Click += new System.EventHandler(this.next_to_form0_click);

			gbWizardMain.ResumeLayout();
			this.ResumeLayout();
		}

		private void next_to_form0_click(object sender, System.EventArgs e)
		{
			// Detaches itself first, so the next Next click reaches only the handler added below.
			btnNext.Click -= new System.EventHandler(this.next_to_form0_click);
			this.SuspendLayout();
			gbWizardMain.SuspendLayout();
			int count = gbWizardMain.Controls.Count;
			if(count > 0)
			{
				do
				{
					gbWizardMain.Controls.RemoveAt(count - 1);					
					count = gbWizardMain.Controls.Count;
				}while(count > 0);
			}
			gbWizardMain.ResumeLayout();
			this.ResumeLayout();
									
			this.SuspendLayout();
			gbWizardMain.SuspendLayout();
			CheckBox opt0 = new CheckBox();
			opt0.Text = "again";
			opt0.Location  = new Point(20,20); 
			gbWizardMain.Controls.Add(opt0);			
			// Prev is wired back to the first page and enabled; that page's handler removes this
			// subscription and disables Prev again.
			btnPrev.Click += new System.EventHandler(this.next_to_base_form_click);
			btnPrev.Enabled = true;
			btnNext.Click += new System.EventHandler(this.next_to_form1_click);

			gbWizardMain.ResumeLayout();
			this.ResumeLayout();
		}
		private void next_to_form1_click(object sender, System.EventArgs e)
		{
		}

		private void btnNext_Click(object sender, System.EventArgs e)
		{
			
		}
	}
}
