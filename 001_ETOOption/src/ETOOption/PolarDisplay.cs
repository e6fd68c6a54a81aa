/*
 * A double-buffered user control that draws a polar chart: an outer ellipse, concentric rings
 * whose count and spacing follow rScale, four diagonal spokes and two axes, then one line from the
 * centre for each indicator. Callers add indicators with AddIndicator, keep the returned index and
 * move them with SetPosition, which repaints. Dragging with a mouse button held rescales rScale by
 * the ratio of the pointer's distance from the centre to its distance at the click, clamped to 0.1
 * through 10.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

namespace ETOOption
{
	/// <summary>
	/// Summary description for PolarDisplay.
	/// </summary>
	public class PolarDisplay : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// One indicator: a colour, a title that Paint doesn't draw, an angle Theta in radians
		/// passed straight to Math.Cos and Math.Sin, and a Radius in units of the innermost ring's
		/// radius.
		/// </summary>
		private class PolarIndicator
		{
			private Color m_Color;
			private string m_Title;
			private float m_Theta;
			private float m_Radius;

			public PolarIndicator(Color color, string title)
			{
				m_Color = color;
				m_Title = title;
			}
			public PolarIndicator()
			{
			}

			public Color IndicatorColor
			{
				get{return m_Color;}
				set{m_Color = value;}
			}
			public string title
			{
				get{return m_Title;}
				set{m_Title = value;}
			}
			public float Theta
			{
				get{return m_Theta;}
				set{m_Theta = value;}
			}
			public float Radius
			{
				get{return m_Radius;}
				set{m_Radius = value;}
			}
		}
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		/// <summary>
		/// Indicators in the order added; the index AddIndicator returns is a position in this
		/// list.
		/// </summary>
		private List<PolarIndicator> indicators = new List<PolarIndicator>();

		private Color templateColor;
		private Color semiTemplateColor;
		private Color thetaColor;
		/// <summary>
		/// Larger values shrink the innermost ring and add rings: one ring is drawn for each whole
		/// step of j below rScale - 1.
		/// </summary>
		private float rScale;

		/// <summary>
		/// True from a mouse-down away from the centre until mouse-up; only then do moves rescale.
		/// </summary>
		private bool resizing;
		private float clickDist;
		/// <summary>
		/// Captured at mouse-down so each move scales from the same starting point rather than
		/// compounding.
		/// </summary>
		private float rScaleAtClick;
		private int zFactor;

		public PolarDisplay()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			this.DoubleBuffered = true;

			rScale = 3.0F;
			templateColor = System.Drawing.Color.Black;
			semiTemplateColor = System.Drawing.Color.LightBlue;
			thetaColor = System.Drawing.Color.LightSalmon;

			resizing = false;
		}
		public int AddIndicator(Color color, string title)
		{			
			indicators.Add(new PolarIndicator(color, title));
			return indicators.Count - 1;
		}
		public void SetPosition(int indicatorIndex, float theta, float r)
		{
			// Indexes at or beyond Count are ignored, though the control still repaints; a
			// negative index reaches the list indexer, which throws.
			if(indicatorIndex < indicators.Count)
			{
				indicators[indicatorIndex].Theta = theta;
				indicators[indicatorIndex].Radius = r;
			}
			Invalidate();
		}
		public Color TemplateColor
		{
			set {templateColor = value;}
			get {return templateColor;}
		}
		public Color SemiTemplateColor
		{
			set {semiTemplateColor = value;}
			get {return semiTemplateColor;}
		}
		public Color ThetaColor
		{
			set {thetaColor = value;}
			get {return thetaColor;}
		}
		public float RScale
		{
			set {rScale = value;}
			get {return rScale;}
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
			}			
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// PolarDisplay
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Name = "PolarDisplay";
			this.Paint += new System.Windows.Forms.PaintEventHandler(this.PolarDisplay_Paint);
			this.MouseDown += new System.Windows.Forms.MouseEventHandler(MyMouseDown);
			this.MouseUp += new System.Windows.Forms.MouseEventHandler(MyMouseUp);
			this.MouseMove += new System.Windows.Forms.MouseEventHandler(MyMouseMove);
			this.ResumeLayout(false);

		}
		#endregion

		private void PolarDisplay_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			Graphics g = e.Graphics;
			g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;

			Pen templatePen = new Pen(templateColor, 1);
			Pen semiTemplatePen = new Pen(semiTemplateColor, 2);
			Pen thetaPen = new Pen(thetaColor, 2);
			SolidBrush greyBrush = new SolidBrush(Color.Gray);
			Pen greyPen = new Pen(Color.Gray, 1);

			int width = this.Size.Width;
			int height = this.Size.Height;

			int xOffset = 0;
			int yOffset = 0;
			
			Rectangle rect = this.ClientRectangle;
			// The outer ellipse fills the whole client area, so on a non-square control it is an
			// oval.
			g.DrawEllipse(templatePen, rect);
			int minSize = (width < height) ? width : height;

			// Squares rect to the shorter side: for 200 wide by 300 high, xOffset is -50 and
			// Inflate(0, -50) leaves a 200x200 rect centred vertically.
			if(width < height)
			{
				xOffset = (width - height)/2;
				rect.Inflate(0, xOffset);
			}
			else if(height < width)
			{
				yOffset = (height - width)/2;
				rect.Inflate(yOffset, 0);
			}

			// The offsets, zero or negative, gain a further 16-pixel margin; they set the spoke
			// length and the axis ends below.
			yOffset = yOffset-16;
			xOffset = xOffset-16;

			// For a 200x200 control and rScale 3: (200 - 16) * 0.9 / 6 = 27.6, truncated to 27;
			// the delta is 27 - 100 = -73, shrinking rect to 54x54.
			int innerRadius = (int)((float)(minSize-16)*0.9/(rScale*2.0));
			int deltaInnerToOuter = innerRadius - minSize/2;
			rect.Inflate(deltaInnerToOuter, deltaInnerToOuter);

			int i = 0;
			if(0 < (rScale - 1.0))
			{
				
				// Math.Pow(5.0, 0) is 1, so the modulo test always passes and scale is 1; ring j
				// is inflated by j * innerRadius, giving radius (j + 1) * innerRadius. With rScale
				// 3, j takes 0 and 1: rings of radius 27 and 54 labelled 0 and 1.
				for(float j = 0; j < (rScale - 1.0); j++)
				{
					if((i % (int)(Math.Pow(5.0,0))) == 0)
					{
						float scale = (float)(1.0/Math.Pow(5.0,0));
						Rectangle r = rect;
						r.Inflate((int)((double)(j)*scale*(float)innerRadius),(int)((double)(j)*scale*(float)innerRadius));
						g.DrawEllipse(thetaPen, r);
						// Each label sits 5 pixels right of its ring's right edge and about 15
						// pixels above the ring's mid-height.
						float nx = (float)r.Width + r.X + 5;
						double yMid = (double)r.Height * 0.5;
						float ny = (float)((double)r.Y + yMid - 15.0);
						Font drawFont = new Font("Arial", 8);
						g.DrawString(String.Format("{0:D}", i), drawFont, greyBrush, nx, ny);
						drawFont.Dispose();
					}
					i = i + 1;
				}
			}

			int midX = width/2;
			float x_mid = midX;
			int midY = height/2;
			float y_mid = midY;
			float r_outer;
			float x0;
			float y0;
			float x1;
			float y1;
			// Works out to half the shorter side minus 16 either way: a 300x200 control gives
			// yOffset -66, so 150 - 66 = 84, and 200x300 gives 100 - 16 = 84.
			r_outer = midX + yOffset;

			// Each spoke runs from angle a to a + π through the centre, at 30, 60, 120 and 150
			// degrees.
			x0 = (float)(Math.Cos((float)(Math.PI/6))*r_outer + x_mid);
			y0 = (float)(Math.Sin((float)(Math.PI/6))*r_outer + y_mid);
			x1 = (float)(Math.Cos((float)(Math.PI+Math.PI/6))*r_outer + x_mid);
			y1 = (float)(Math.Sin((float)(Math.PI+Math.PI/6))*r_outer + y_mid);
			g.DrawLine(semiTemplatePen, x0, y0, x1, y1);

			x0 = (float)(Math.Cos((float)(Math.PI/3))*r_outer + x_mid);
			y0 = (float)(Math.Sin((float)(Math.PI/3))*r_outer + y_mid);
			x1 = (float)(Math.Cos((float)(Math.PI+Math.PI/3))*r_outer + x_mid);
			y1 = (float)(Math.Sin((float)(Math.PI+Math.PI/3))*r_outer + y_mid);
			g.DrawLine(semiTemplatePen, x0, y0, x1, y1);

			x0 = (float)(Math.Cos((float)(2*Math.PI/3))*r_outer + x_mid);
			y0 = (float)(Math.Sin((float)(2*Math.PI/3))*r_outer + y_mid);
			x1 = (float)(Math.Cos((float)(Math.PI+2*Math.PI/3))*r_outer + x_mid);
			y1 = (float)(Math.Sin((float)(Math.PI+2*Math.PI/3))*r_outer + y_mid);
			g.DrawLine(semiTemplatePen, x0, y0, x1, y1);

			x0 = (float)(Math.Cos((float)(5*Math.PI/6))*r_outer + x_mid);
			y0 = (float)(Math.Sin((float)(5*Math.PI/6))*r_outer + y_mid);
			x1 = (float)(Math.Cos((float)(Math.PI+5*Math.PI/6))*r_outer + x_mid);
			y1 = (float)(Math.Sin((float)(Math.PI+5*Math.PI/6))*r_outer + y_mid);
			g.DrawLine(semiTemplatePen, x0, y0, x1, y1);
			
			// The horizontal axis is inset by -yOffset at both ends, with a label placed at each
			// end just above the line.
			g.DrawLine(templatePen, -yOffset, midY, width+yOffset, midY);
			Font f = new Font("ariel", 8);
			float middle = midY-4;
			g.DrawString("1", f, greyBrush, (float)(width+yOffset), middle);
			g.DrawString("180", f, greyBrush, 0, middle);

			// The vertical axis is inset by -xOffset at top and bottom.
			g.DrawLine(templatePen, midX, -xOffset, midX, xOffset+height);

			for(i = 0; i < indicators.Count; i++)
			{
				// A Radius of 1 reaches the innermost ring; because screen y grows downward, a
				// positive Theta turns clockwise.
				float r = indicators[i].Radius * innerRadius;
				float theta = indicators[i].Theta;
				float indicatorX = (float)(r * Math.Cos(theta) + x_mid);
				float indicatorY = (float)(r * Math.Sin(theta) + y_mid);
				Color indicatorColor = indicators[i].IndicatorColor;
				using (Pen indicatorPen = new Pen(indicatorColor, 2))
					g.DrawLine(indicatorPen, x_mid, y_mid, indicatorX, indicatorY);
			}
			f.Dispose();
			templatePen.Dispose();
			semiTemplatePen.Dispose();
			thetaPen.Dispose();
			greyBrush.Dispose();
			greyPen.Dispose();
		}
		protected void MyMouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			rScaleAtClick = rScale;
			
			// zFactor counts divisions of the truncated scale by 5 until it is 5 or less: rScale
			// 10 gives 10 to 2, so 1; rScale 130 gives 26 then 5, so 2; rScale 3 gives 0.
			int iDir = (int)rScaleAtClick;
			zFactor = 0;
			if(iDir > 5)
			{
				int count = 0;
				do
				{
					iDir = iDir/5;
					count++;
				}while(iDir > 5);
				zFactor = count;
			}

			int midX = this.Size.Width/2;
			int midY = this.Size.Height/2;
			// Later moves scale rScale by the ratio of the new distance to this one; both carry the
			// same power of 5. A click on the centre starts no zoom.
			clickDist = (float)Math.Sqrt(Math.Pow((e.Y-midY),2) + Math.Pow((e.X-midX),2))*(float)Math.Pow(5.0,zFactor);
			resizing = clickDist > 0;
		}


		protected void MyMouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			// Ends the drag, so later moves leave rScale alone.
			resizing = false;
		}
		protected void MyMouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
		{					
			// Moves with x or y at or below 0, or beyond the control's size, are ignored, so the
			// scale holds until the pointer comes back inside.
			if((resizing == true) && (e.X > 0))
			{
				if((e.X <= this.Size.Width) && (e.Y > 0))
				{
					if(e.Y <= this.Size.Height)
					{
						int midX = this.Size.Width/2;
						int midY = this.Size.Height/2;
						float dist = (float)Math.Sqrt(Math.Pow((e.Y-midY),2) + Math.Pow((e.X-midX),2))*(float)Math.Pow(5.0,zFactor);
						// The power of 5 cancels in the ratio: a click 40 pixels from the centre
						// at rScale 2, then a move to 60 pixels, gives 60 / 40 * 2 = 3.
						float r = (dist/clickDist)*rScaleAtClick;
						rScale = r;
						float newScale;
						// Clamps to 0.1 through 10 before the value is kept and the control
						// repaints.
						if(r < 0.1)
						{
							newScale = (float)0.1;
						}
						else if(r > 10)
						{
							newScale = (float)10.0;
						}
						else
						{
							newScale = r;
						}
						rScale = newScale;
						Invalidate();
					}
				}
			}
		}
	}
}
