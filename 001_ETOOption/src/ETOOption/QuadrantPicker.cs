/*
 * Draws a zigzag of seven vertices joined by six segments, lets the user pick a start and end
 * vertex by dragging two sliders along a bar under it, and shows measurement progress over the
 * chosen range. QuadrantPicker_SizeChanged derives the pixel geometry (width, segWidth, segHeight,
 * centerY) that painting, hit testing and the quadrant mapping all read, so it needs to have run
 * before those give sensible results. A drag runs MouseDown (pick a slider), then OnMouseMove
 * (move it, keep the span between one and four segments, map pixels back to vertex indices), then
 * MouseUp (snap to vertices). The host sets the range with SetQuadrants, reads it with
 * GetQuadrants, and drives the display through SetProgressPoint, DisplayProgress and Measuring,
 * whose timers repaint the control once a second.
 */
using System;
using System.Drawing;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

namespace ETOOption
{
    public partial class QuadrantPicker : UserControl
    {
        /// <summary>
        /// Selected range as vertex indices 0..6; OnPaint treats segment i as selected when
        /// startquad &lt;= i and i + 1 &lt;= endquad, so a range of 0 to 4 marks segments 0 to 3.
        /// </summary>
        private int startquad;
        private int endquad;
        /// <summary>
        /// Slider x positions in pixels; the start slider's box spans from 4 px left of its
        /// position up to it, and the end slider's box from its position to 4 px right.
        /// </summary>
        private int startSliderPosition;
        private int endSliderPosition;
        /// <summary>
        /// Which slider the current drag moves, as returned by SliderSelected: 0 none, 1 start, 2
        /// end.
        /// </summary>
        private int sliderSelected;
        private bool progressDisplayed;
        /// <summary>
        /// Segment index the measurement is in and the fraction 0..1 of it completed; OnPaint reads
        /// points[quadrantProgress + 1], so the index has to stay below 6.
        /// </summary>
        private int quadrantProgress;
        private float quadrantFractionProgress;
        private bool measuring;
        private bool measuringDisplayed;
        private bool progressIndicatorDisplayed;
        private bool hideSelect;
        /// <summary>
        /// Client geometry cached by QuadrantPicker_SizeChanged; these fields are assigned nowhere
        /// else, so they stay zero until that handler runs.
        /// </summary>
        private int width;
        private int height;
        private int segWidth;
        private int segHeight;
        private int centerY;

        public QuadrantPicker()
        {
            bool enteredOK = false;
            try
            {

                // InitializeComponent creates the timers that SetProgressPoint and the property
                // setters enable, so it has to come first.
                InitializeComponent();
                // Default values
                startSliderPosition = 4; // left side 0th position
                startquad = 0;
                endquad = 4;
                // SetQuadrants overwrites the start slider position set above, deriving both
                // slider positions from the current client size.
                SetQuadrants(0, 4);
                progressDisplayed = false;
                quadrantProgress = 0;
                quadrantFractionProgress = 0;
                measuring = false;
                measuringDisplayed = false;
                hideSelect = false;
                enteredOK = true;
            }
            finally
            {
                // If anything above throws, the partly built control is disposed before the
                // exception leaves the constructor.
                if (!enteredOK)
                    Dispose(true);
            }
        }

        /// <summary>
        /// Inform control that progress is to be updated
        /// </summary>
        /// <param name="quadrant">the quadrant in which the measurement currently is</param>
        /// <param name="progressFraction">the fraction of the quadrant arc sweep that has been completed. [0..1].</param>
        public void SetProgressPoint(int quadrant, float progressFraction)
        {
            if ((quadrantProgress != quadrant) || (quadrantFractionProgress != progressFraction))
            {
                // Only restart the timer if we actually are changing something, otherwise we will continuously reset
                // the timer and nothing will happen.
                progressTimer.Enabled = true;
                quadrantProgress = quadrant;
                quadrantFractionProgress = progressFraction;
                // Turning progressDisplayed on also hides the slider bar, because OnPaint draws
                // the bar only while no progress is shown.
                progressDisplayed = true;
                Invalidate();
            }
        }

        /// <summary>
        /// Set the quadrants and update the control
        /// </summary>
        public void SetQuadrants(int start, int end)
        {
            startquad = start;
            endquad = end;
            // Reads ClientRectangle directly instead of the cached segWidth, so the result does
            // not depend on QuadrantPicker_SizeChanged having run.
            Size size = this.ClientRectangle.Size;
            // segmentWidth uses the formula of segWidth. With a width of 205, it is (205 - 9) / 6 =
            // 32, so quadrants 0 and 4 put the sliders at 4 and 130. The start slider lands on the
            // vertex x (segWidth * i + 4), the end slider 2 px left of it, the same offsets the
            // mouse-up snap uses.
            int segmentWidth = (size.Width - 9) / 6;
            startSliderPosition = segmentWidth * start + 4;
            endSliderPosition = segmentWidth * end + 2;
            Invalidate();
        }

        /// <summary>
        /// Get the quadrants out of the control
        /// </summary>
        public unsafe void GetQuadrants(int* start, int* end)
        {
            *start = startquad;
            *end = endquad;
        }

        /// <summary>
        /// Display the measurement progress
        /// </summary>
        public bool DisplayProgress
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return progressDisplayed;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                // This setter does not invalidate; the change shows on the next repaint, which the
                // progress timer triggers within a second when it is enabled.
                progressTimer.Enabled = value;
                progressDisplayed = value;
                progressIndicatorDisplayed = value;
                progressTimer.Enabled = value;
            }
        }
        /// <summary>
        /// If this is true, the "measuring" message will be displayed
        /// </summary>
        public bool Measuring
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return measuring;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                measuring = value;
                // The measuring timer toggles measuringDisplayed each second, so after turning on,
                // MEASURING first appears one tick later. Turning off clears the flag and repaints
                // at once, so the text cannot stay on screen.
                measuringTimer.Enabled = value;
                if (value == false)
                {
                    measuringDisplayed = false;
                    Invalidate();
                }
            }
        }
        /// <summary>
        /// If this is true, the select bar will not be displayed
        /// </summary>
        public bool HideSelect
        {
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                // No repaint is requested here; the change shows at the next OnPaint.
                this.hideSelect = value;
            }
        }

        #region Methods

        /// <summary>
        /// Maps a pixel x to the nearest vertex index 0..6. x is raised to at least 4, and values
        /// past width - 9 are pulled to width - 13; then x / (width - 13) is scaled by 6 and
        /// rounded. With a client width of 205 the divisor is 192: x = 130 gives 4.06, so 4; x =
        /// 100 gives 3.125, so 3; x = 200 is clamped to 192, giving 6.
        /// </summary>
        protected int GetQuadrant(int x)
        {
            int width = this.width;
            // Constrain bar to do not stick out left and right
            if (x < 4)
            {
                x = 4;
            }
            else if (x > width - 9)
            {
                x = width - 13;
            }
            // Work out which quadrant it is in
            double xx = ((double)x) / ((double)(this.width - 13));

            return (int)Math.Round(xx * 6);
        }

        protected int SliderSelected(int x, int y)
        {
            int result = 0;
            // Hit test over a band 8 px above and below centerY. The start slider's window runs
            // from 8 px left to 4 px right of its position, and the end slider's from 4 px left to
            // 8 px right, each wider than its 4 px box. Where both windows cover x, the start
            // slider wins because it is tested first.
            if ((y <= this.centerY + 8) && (y >= this.centerY - 8))
            {
                if ((x <= this.startSliderPosition + 4) && (x >= this.startSliderPosition - 8))
                {
                    result = 1;
                }
                else
                {
                    if ((x >= this.endSliderPosition - 4) && (x <= this.endSliderPosition + 8))
                    {
                        result = 2;
                    }
                }
            }

            return result;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            Pen blackEdge = new Pen(Color.Black, 1);
            Pen greyEdge = new Pen(Color.Gray, 1);
            Pen greenEdge = new Pen(Color.Green, 2);
            Pen greenEdge1 = new Pen(Color.Green, 1);
            Pen redEdge1 = new Pen(Color.Red, 4);
            // Vertices zigzag with x = segWidth * i + 4 and y cycling middle, top, middle, bottom,
            // middle, top, middle. At 205 by 107 (segWidth 32, segHeight 44), vertex 0 is (4, 48),
            // vertex 1 is (36, 4) and vertex 3 is (100, 92).
            Point[] points = new Point[7];
            points[0].X = 4;
            points[0].Y = segHeight + 4;
            points[1].X = segWidth + 4;
            points[1].Y = 4;
            points[2].X = (segWidth * 2) + 4;
            points[2].Y = segHeight + 4;
            points[3].X = (segWidth * 3) + 4;
            points[3].Y = (segHeight * 2) + 4;
            points[4].X = (segWidth * 4) + 4;
            points[4].Y = segHeight + 4;
            points[5].X = (segWidth * 5) + 4;
            points[5].Y = 4;
            points[6].X = (segWidth * 6) + 4;
            points[6].Y = segHeight + 4;
            int startquad = this.startquad;
            int endquad = this.endquad;
            
            // Draw our coordinate system
            for (int i = 0; i < (points.Length - 1); i++)
            {
                if (i >= startquad && (i + 1) <= endquad)
                {
                    // Draw a double thick line as a selected area
                    g.DrawLine(greenEdge, points[i], points[i + 1]);
                }
                else
                {
                    // Draw a normal line
                    g.DrawLine(greyEdge, points[i], points[i + 1]);
                }
            }
            // Now draw crossing points
            for (int i = 0; i < points.Length; i++)
            {
                // Vertices startquad..endquad are filled green only when the range is not empty;
                // every vertex gets a green outline either way.
                if ((startquad != endquad) && (i >= startquad && i <= endquad))
                    g.FillEllipse(Brushes.Green, points[i].X - 4, points[i].Y - 4, 8, 8);
                else
                    g.FillEllipse(Brushes.White, points[i].X - 4, points[i].Y - 4, 8, 8);
                g.DrawEllipse(greenEdge1, points[i].X - 4, points[i].Y - 4, 8, 8);
            }

            // See if we need to draw the measurement indicator. 1 second on 1 second off
            if (measuringDisplayed == true)
            {
                Font drawFont = new Font("Arial", 16);
                g.DrawString("MEASURING", drawFont, Brushes.Red, 0, (float)(this.height * 0.5 - 11));
                drawFont.Dispose();
            }

            // If we are not measuring, draw the select control
            if (measuring == false && progressDisplayed == false && hideSelect == false)
            {
                // The bar baseline at height - 5 is the same y as centerY, so the slider boxes sit
                // centred on it and the hit band in SliderSelected covers them.
                int l = this.height - 5;
                g.DrawLine(blackEdge, 1, l, width, l);
                g.DrawLine(blackEdge, 1, this.height - 3, 1, this.height - 7);
                g.DrawLine(blackEdge, this.width, this.height - 3, this.width, this.height - 7);
                g.FillRectangle(Brushes.Aquamarine, startSliderPosition - 4, centerY - 4, 4, 8);
                g.DrawRectangle(blackEdge, startSliderPosition - 4, centerY - 4, 4, 8);
                Point[] pno = new Point[3];
                pno[0].X = startSliderPosition - 4;
                pno[0].Y = centerY - 4;
                pno[1].X = startSliderPosition - 2;
                pno[1].Y = centerY - 6;
                pno[2].X = startSliderPosition;
                pno[2].Y = centerY - 4;
                g.FillPolygon(Brushes.Black, pno);
                // Each slider casts a grey mark from its triangle to the top edge. The end mark at
                // endSliderPosition + 2 falls on the vertex x for positions set by SetQuadrants or
                // the mouse-up snap, which place the end slider 2 px left of the vertex.
                int startMarkX = startSliderPosition - 2;
                g.DrawLine(greyEdge, startMarkX, centerY - 6, startMarkX, 0);

                g.FillRectangle(Brushes.Aquamarine, endSliderPosition, centerY - 4, 4, 8);
                g.DrawRectangle(blackEdge, endSliderPosition, centerY - 4, 4, 8);
                // The Y values are reused from the start triangle; only X is mirrored, so the peak
                // sits over the end box.
                pno[0].X = endSliderPosition + 4;
                pno[1].X = endSliderPosition + 2;
                pno[2].X = endSliderPosition;
                g.FillPolygon(Brushes.Black, pno);
                int endMarkX = endSliderPosition + 2;
                g.DrawLine(greyEdge, endMarkX, centerY - 6, endMarkX, 0);
            }
            // If measurement progress in progress, draw that
            if (progressDisplayed == true)
            {
                // Interpolates the progress point along segment quadrantProgress. At 205 by 107,
                // quadrant 0 with fraction 0.5 runs from (4, 48) to (36, 4) and gives (20, 26).
                int x = points[quadrantProgress].X;
                int y = points[quadrantProgress].Y;
                int x1 = points[quadrantProgress + 1].X;
                int y1 = points[quadrantProgress + 1].Y;
                int xMove = (int)Math.Round(quadrantFractionProgress * (x1 - x) + x);
                int yMove = (int)Math.Round(quadrantFractionProgress * (y1 - y) + y);
                int i;
                // Segments from startquad up to the current one are drawn fully red. If
                // quadrantProgress is below startquad, neither loop draws anything and only the
                // partial segment appears.
                for (i = startquad; i < quadrantProgress; i++)
                {
                    // Draw prev segments thick red
                    g.DrawLine(redEdge1, points[i], points[i + 1]);
                }
                // Draw current segment up to the progress point
                g.DrawLine(redEdge1, points[quadrantProgress].X, points[quadrantProgress].Y, xMove, yMove);
                // Draw entered quadrants red
                for (i = startquad; i <= quadrantProgress; i++)
                {
                    g.FillEllipse(Brushes.Red, points[i].X - 5, points[i].Y - 5, 10, 10);
                }
            }
            blackEdge.Dispose();
            greyEdge.Dispose();
            greenEdge.Dispose();
            greenEdge1.Dispose();
            redEdge1.Dispose();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            int x = e.X;

            // This switch clamps x per slider: the start slider to [4, Width - segWidth], leaving
            // one segment to its right, and the end slider to [segWidth, Width - 9]. With
            // sliderSelected 0 both switches do nothing, so a plain mouse move changes nothing.
            switch (sliderSelected)
            {
                case 1:
                    // Constrain slider
                    // to stay from edge to edge
                    if (x < 4)
                    {
                        x = 4;
                    }
                    else if (x > this.Width - segWidth)
                    {
                        x = this.Width - segWidth;
                    }
                    break;
                case 2:
                    // Constrain slider
                    // to stay from edge to edge
                    if (x > this.Width - 9)
                    {
                        x = this.Width - 9;
                    }
                    else if (x < this.segWidth)
                    {
                        x = this.segWidth;
                    }
                    break;
            }

            switch (sliderSelected)
            {
                case 1:
                    if (x != startSliderPosition)
                    {
                        // Dragging the start slider past the end slider pushes the end slider 1 px
                        // beyond it. The quadrants are then recomputed, with the end slider read
                        // at endSliderPosition - 1.
                        startSliderPosition = x;
                        // Do not let the two sliders intersect
                        if (x >= endSliderPosition)
                        {
                            endSliderPosition = x + 1;
                        }
                        int start = GetQuadrant(x);
                        int end = GetQuadrant(endSliderPosition - 1);
                        if (start != startquad || end != endquad)
                        {
                            startquad = start;
                            endquad = end;
                        }
                        // Are we over the max limit?
                        if ((this.endSliderPosition - this.startSliderPosition) > (this.segWidth * 4))
                        {
                            this.endSliderPosition = this.startSliderPosition + (this.segWidth * 4);
                            this.startquad = this.GetQuadrant(this.startSliderPosition);
                            this.endquad = this.GetQuadrant(this.endSliderPosition - 1);
                        }
                        // Are we under the min limit?
                        else if ((this.endSliderPosition - this.startSliderPosition) < this.segWidth)
                        {
                            this.endSliderPosition = this.startSliderPosition + this.segWidth;
                            this.startquad = this.GetQuadrant(this.startSliderPosition);
                            this.endquad = this.GetQuadrant(this.endSliderPosition - 1);
                        }
                        // Keep us on our spot
                        if (this.endSliderPosition > (this.Width - 9))
                        {
                            // Holds the end slider inside the right edge, the same limit the end
                            // drag clamps to.
                            this.endSliderPosition = this.Width - 9;
                        }
                        this.Invalidate();
                    }
                    break;
                case 2:
                    if (x != endSliderPosition)
                    {
                        endSliderPosition = x;
                        // Do not let the two sliders intersect
                        if (x <= startSliderPosition)
                        {
                            startSliderPosition = x - 1;
                        }
                        int start = GetQuadrant(startSliderPosition);
                        int end = GetQuadrant(endSliderPosition - 1);
                        if (start != startquad || end != endquad)
                        {
                            startquad = start;
                            endquad = end;
                        }
                        // Are we over the max limit?
                        if (((this.endSliderPosition - this.startSliderPosition) > (this.segWidth * 4)))
                        {
                            int newStart = this.endSliderPosition - (this.segWidth * 4);
                            this.startSliderPosition = newStart;
                            this.startquad = this.GetQuadrant(newStart);
                            this.endquad = this.GetQuadrant(this.endSliderPosition - 1);
                        }
                        // Are we under the min limit?
                        else if ((this.endSliderPosition - this.startSliderPosition) < this.segWidth)
                        {
                            int newStart = this.endSliderPosition - this.segWidth;
                            this.startSliderPosition = newStart;
                            this.startquad = this.GetQuadrant(newStart);
                            this.endquad = this.GetQuadrant(this.endSliderPosition - 1);

                        }
                        // Keep us from converging to the left with the startSlider
                        if (this.startSliderPosition < 4)
                        {
                            this.startSliderPosition = 4;
                        }
                        this.Invalidate();
                    }
                    break;
            }
        }

        private void QuadrantPicker_MouseDown(object sender, MouseEventArgs e)
        {
            // Chooses the slider for the coming drag; a press off both sliders stores 0, so
            // OnMouseMove ignores that drag.
            this.sliderSelected = this.SliderSelected(e.X, e.Y);
        }

        private void QuadrantPicker_MouseUp(object sender, MouseEventArgs e)
        {
            // Keep the sliders on the lines
            this.startSliderPosition = (this.GetQuadrant(this.startSliderPosition) * this.segWidth) + 4;
            // Snaps each slider to its nearest vertex with the same offsets as SetQuadrants (start
            // + 4, end + 2). This runs on every release, even when no slider was picked. At a
            // client width of 205, positions already on vertices map back to themselves: end 130
            // gives quadrant 4 and returns 130. startquad and endquad keep the values from the
            // last move.
            this.endSliderPosition = (this.GetQuadrant(this.endSliderPosition) * this.segWidth) + 2;
            // Clearing the selection stops later mouse moves from dragging until the next press
            // lands on a slider.
            this.sliderSelected = 0;
            Invalidate();
        }

        private void progressTimer_Tick(object sender, EventArgs e)
        {
            // Toggle the flashing progress indicator
            progressIndicatorDisplayed = !progressIndicatorDisplayed;
            // Only toggles the flag and repaints; while the timer runs, this forces a repaint
            // every second.
            Invalidate();
        }

        private void measuringTimer_Tick(object sender, EventArgs e)
        {
            // Toggle the flashing measurement indicator
            measuringDisplayed = !measuringDisplayed;
            Invalidate();
        }

        private void animationTimer_Tick(object sender, EventArgs e)
        {

        }

        private void QuadrantPicker_SizeChanged(object sender, EventArgs e)
        {
            Size size = this.ClientRectangle.Size;
            width = size.Width;
            int height = size.Height;
            this.height = height;
            // Geometry for the current client size. At 205 by 107, segWidth = (205 - 9) / 6 = 32,
            // segHeight = (107 - 19) / 2 = 44 and centerY = 102. The slider positions are not
            // rescaled here; SetQuadrants recomputes them.
            this.segWidth = (width - 9) / 6;
            this.segHeight = (height - 19) / 2;
            this.centerY = height - 5;
        }
        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                // The finally makes the base control dispose even if disposing the container,
                // which holds the three timers, throws.
                try
                {
                    if (this.components != null)
                    {
                        this.components.Dispose();
                    }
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
        #endregion
    }
}
