using System.Drawing;
using System.Windows.Forms;

namespace DbConverter
{
    /// <summary>
    /// A visual ProgressBar with Text
    /// </summary>
    public class TextProgressBar : ProgressBar
    {
        public bool ShowNumbers { get; set; }
        public string CustomText { get; set; }


        /// <summary>
        /// The active text brush also strokes the border in OnPaint.
        /// </summary>
        private Brush _atc = Brushes.White;
        public Brush ActiveTextColor
        {
            get => _atc;
            set => _atc = value;
        }

        private Brush _itc = Brushes.Black;
        public Brush InactiveTextColor
        {
            get => _itc;
            set => _itc = value;
        }

        private Brush _abc = Brushes.LightGreen;
        public Brush ActiveBackColor
        {
            get => _abc;
            set => _abc = value;
        }

        private Brush _ibc = Brushes.DarkGray;
        public Brush InactiveBackColor
        {
            get => _ibc;
            set => _ibc = value;
        }

        public TextProgressBar()
        {
            // UserPaint with AllPaintingInWmPaint makes OnPaint do all the drawing; without it the
            // native bar would be painted instead.
            SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint, true);
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Rectangle newcr = ClientRectangle;
            Graphics _g = e.Graphics;

            // Draw a border around the bar.
            using (var pen = new Pen(_atc, 3)) _g.DrawRectangle(pen, newcr);

            // Shrink the rectangle by a few pixels to keep clear of the border.
            newcr.Inflate(-3, -3);

            // When two rectangles occupy the same area we shall call this
            // the intersection. The int represents the
            // width of the intersection.
            int intersectionWidth = this.Maximum > 0
                ? (int)System.Math.Round(((float)this.Value / (float)this.Maximum) * newcr.Width)
                : 0;

            // By setting the width we are shrinking the intersection but since
            // the origin remains the same there will be blank space on the
            // right hand side of the bar!
            Rectangle intersectionRect = new Rectangle(newcr.X, newcr.Y, intersectionWidth, newcr.Height);

            //calculating the remainder rectangle
            Rectangle remainderRect = new Rectangle(newcr.X + intersectionWidth, newcr.Y, newcr.Width - intersectionWidth, newcr.Height);

            string text = CustomText;
            // With Value 30 and Maximum 120 this appends " 30/120" to the caption.
            if (ShowNumbers) text = text + " " + Value.ToString() + "/" + Maximum.ToString();
            using (var f = new Font(FontFamily.GenericSerif, 10))
            {
                SizeF stringSize = _g.MeasureString(text, f);
                // Centres the caption on the whole control, e.g. width 200 and caption width 60
                // gives X = 70.
                var stringLocation = new Point(System.Convert.ToInt32((this.Width / 2) - stringSize.Width / 2),
                                               System.Convert.ToInt32((this.Height / 2) - stringSize.Height / 2));
                // Adding 0.5 before the cast rounds the caption's right edge to the nearest pixel.
                int stringRightX = (int)(stringLocation.X + stringSize.Width + 0.5);

                _g.FillRectangle(InactiveBackColor, remainderRect);
                // The inactive caption is drawn only while the filled part has not passed the
                // caption's right edge; once it has, the active pass below covers the whole
                // caption.
                if (!(intersectionWidth > stringRightX))
                    _g.DrawString(text, f, _itc, stringLocation);


                if (intersectionWidth > 0)
                {
                    _g.FillRectangle(_abc, intersectionRect);

                    if (stringRightX < intersectionWidth)
                    {
                        _g.DrawString(text, f, _atc, stringLocation);
                    }
                    else if (stringLocation.X <= intersectionWidth)
                    {
                        Region oldClip = _g.Clip;
                        // Clipping to the filled width splits the caption: the part over the
                        // filled bar is redrawn in the active colour, the rest keeps the inactive
                        // colour drawn earlier.
                        using (var clip = new Region(new RectangleF(stringLocation.X, stringLocation.Y, intersectionWidth - stringLocation.X + 1, stringSize.Height)))
                            _g.Clip = clip;
                        _g.DrawString(text, f, _atc, stringLocation.X, stringLocation.Y);
                        _g.Clip = oldClip;
                        oldClip.Dispose();
                    }
                }
            } // using
        }
    }
}
