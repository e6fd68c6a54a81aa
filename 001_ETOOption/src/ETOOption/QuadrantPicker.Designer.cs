using System.Windows.Forms;

namespace ETOOption
{
   partial class QuadrantPicker
   {
      /// <summary>
      /// Required designer variable.
      /// </summary>
      private System.ComponentModel.IContainer components;

      #region Component Designer generated code

      /// <summary>
      /// Required method for Designer support - do not modify 
      /// the contents of this method with the code editor.
      /// </summary>
      private void InitializeComponent()
      {
            this.components = new System.ComponentModel.Container();
            this.progressTimer = new System.Windows.Forms.Timer(this.components);
            this.measuringTimer = new System.Windows.Forms.Timer(this.components);
            this.animationTimer = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // progressTimer
            // 
            this.progressTimer.Interval = 1000;
            this.progressTimer.Tick += new System.EventHandler(this.progressTimer_Tick);
            // 
            // measuringTimer
            // 
            this.measuringTimer.Interval = 1000;
            this.measuringTimer.Tick += new System.EventHandler(this.measuringTimer_Tick);
            // 
            // animationTimer
            // 
            this.animationTimer.Tick += new System.EventHandler(this.animationTimer_Tick);
            // 
            // QuadrantPicker
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.DoubleBuffered = true;
            this.Name = "QuadrantPicker";
            this.Size = new System.Drawing.Size(205, 107);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.QuadrantPicker_MouseDown);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.QuadrantPicker_MouseUp);
            this.SizeChanged += new System.EventHandler(this.QuadrantPicker_SizeChanged);
            this.ResumeLayout(false);

        }

      #endregion

      private Timer progressTimer;
      private Timer measuringTimer;
      private Timer animationTimer;
   }
}
