/*
 * Collects event messages in a fixed dialog's list box, scrolled so the newest five stay visible;
 * closing only hides the dialog, so its history is kept for later messages.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ETOOption
{
	public class ACTLogDlg : ETOBaseForm
	{
		[HandleProcessCorruptedStateExceptions]
		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				try
				{
					DisposeComponents();
					return;
				}
				finally
				{
					base.Dispose(true);
				}
			}
			base.Dispose(false);
		}

		private ListBox eventListBox;

		private Container components;

		protected delegate void ShowMessageDelegate(string message);
		public ACTLogDlg()
		{
			bool constructed = false;
			try
			{
				this.InitializeComponent();
				constructed = true;
			}
			finally
			{
				// Disposes the half-built form if InitializeComponent threw.
				if (!constructed)
				{
					base.Dispose(true);
				}
			}
		}

		public void ShowNewMessage(string message)
		{
			if (base.InvokeRequired)
			{
				// Re-enters this method on the UI thread; Invoke blocks until the message has been
				// added.
				base.Invoke(new ACTLogDlg.ShowMessageDelegate(this.ShowNewMessage), message);
				return;
			}
			if (!ETOOptionInterface.IsMpms3 || ACTApplication.Instance().ACTActivated)
			{
				base.Visible = true;
			}
			this.eventListBox.Items.Add(message);
			int count = this.eventListBox.Items.Count;
			// With 8 items, TopIndex becomes 3, so items 3 to 7 are shown.
			if (count > 5)
			{
				this.eventListBox.TopIndex = count - 5;
			}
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
			this.eventListBox = new ListBox();
			base.SuspendLayout();
			this.eventListBox.FormattingEnabled = true;
			this.eventListBox.Location = new Point(-1, -1);
			this.eventListBox.Name = "eventListBox";
			this.eventListBox.Size = new Size(360, 147);
			this.eventListBox.TabIndex = 0;
			this.eventListBox.SelectedIndexChanged += new EventHandler(this.eventListBox_SelectedIndexChanged);
			base.AutoScaleDimensions = new SizeF(6f, 13f);
			base.AutoScaleMode = AutoScaleMode.Font;
			base.ClientSize = new Size(359, 146);
			base.Controls.Add(this.eventListBox);
			base.FormBorderStyle = FormBorderStyle.FixedDialog;
			base.KeyPreview = true;
			base.Location = new Point(100, 100);
			base.MaximizeBox = false;
			base.Name = "ACTLogDlg";
			base.StartPosition = FormStartPosition.Manual;
			this.Text = "ETO Event Log";
			base.FormClosing += new FormClosingEventHandler(this.ACTLogDlg_FormClosing);
			base.ShowInTaskbar = false;
			base.ResumeLayout(false);
		}

		private void eventListBox_SelectedIndexChanged(object sender, EventArgs e)
		{
		}

		private void ACTLogDlg_FormClosing(object sender, FormClosingEventArgs e)
		{
			base.Visible = false;
			// Cancelling the close keeps the form and its list alive for the next message.
			e.Cancel = true;
		}
	}
}
