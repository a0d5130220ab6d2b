/*
 * Draws a schematic of a pipe bundle inside Gcont: a dashed blue outer ring, an optional centre
 * circle, equal circles spaced at even angles around a ring, a green circle when isFut is set, and
 * a dashed red boundary, with a caption giving the pipe count. AddPipe clears and rebuilds the
 * whole drawing on each call, using per-count constants for the start angle, circle size and ring
 * radius. Clicking the control makes it the form's ActiveSec, calls the form's GENER_OK, then
 * applies highlight colours.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace syderia
{
    /// <summary>
    /// Логика взаимодействия для gnbSec.xaml
    /// </summary>
    public partial class gnbSec : UserControl
    {
        /// <summary>
        /// tCount and frm keep the count and form passed to AddPipe; frm must be set before SELECT
        /// or a click runs.
        /// </summary>
        public int tCount;
        public FrmSec frm;

        public gnbSec()
        {
            InitializeComponent();
        }

        public void AddPipe(int cnt, FrmSec f, bool isFut)
        {
            Gcont.Children.Clear();
            this.InvalidateVisual();
            Ellipse el = new Ellipse();
            el.Stroke = Brushes.Blue;
            el.StrokeThickness = 1; el.StrokeDashArray.Add(12); el.StrokeDashArray.Add(6);
            el.Margin = new Thickness(-5, -5, -5, -5);  el.VerticalAlignment = VerticalAlignment.Stretch;  el.HorizontalAlignment = HorizontalAlignment.Stretch; Gcont.Children.Add(el);

            // Count and caption are set before cnt is decremented below, so they show the
            // requested count; for 6, 7 and 8 pipes one goes to the centre and the ring gets cnt −
            // 1.
            tCount = cnt; frm = f;
            txt.Text = cnt.ToString() + " труб" + (cnt < 5 ? "ы" : "");
            if (cnt == 1) txt.Text = cnt.ToString() + " труба";

            // These defaults serve counts without a branch; e.g. 2 pipes start at 0° and get
            // circles at 0° and 180°.
            double CipStart = 0, CipSize = 1, CipRadius = 1;
            bool CipIsCenter = false;

            if (cnt == 1) { CipStart = 54; CipSize = 1; CipRadius = 1; CipIsCenter = true; }
            if (cnt == 3) { CipStart = 30; CipSize = 1.077; CipRadius = 1.072; }
            if (cnt == 4) { CipStart = 45; CipSize = 1.207; CipRadius = 1.172; }
            if (cnt == 5) { CipStart = 54; CipSize = 1.506; CipRadius = 1.333; }
            if (cnt == 6) { CipStart = 54; CipSize = 1.506; CipRadius = 1.333; cnt--; CipIsCenter = true; }
            if (cnt == 7) { CipStart = 54; CipSize = 1.506; CipRadius = 1.333; cnt--; CipIsCenter = true; }
            if (cnt == 8) { CipStart = 13; CipSize = 1.653; CipRadius = 1.333; cnt--; CipIsCenter = true; }


            // Integer division: 8 pipes give cnt 7 and 51°, so angles 13, 64, …, 319 yield seven
            // circles before 370 passes 360.
            double AngleDelta = 360 / cnt;
            // All sizes derive from Width, so the control needs an explicit Width before this
            // runs.
            double dx = this.Width * 0.8 / 2;
            double dx1 = dx;
            // isFut shrinks the ring by 0.8, while dx1 keeps the full size for the green circle.
            if (isFut && cnt > 1) dx *= 0.8;
            double rd = dx * CipRadius;
            // Each ring circle's diameter is dx divided by CipSize, and the ring radius is dx
            // times CipRadius.
            double dy = dx / CipSize;

            if (CipIsCenter)
            {
                Ellipse elc = new Ellipse();
                // A single pipe's centre circle spans 80% of Width, or 64% when isFut is set.
                if (cnt == 1 & isFut)
                {
                    dy = this.Width * 0.8 * 0.8;
                }
                else if (cnt == 1)
                {
                    dy = this.Width * 0.8;
                }
                elc.Width = dy; elc.Height = dy; elc.StrokeThickness = 1.5; elc.Stroke = Brushes.Black;
                Gcont.Children.Add(elc);
            }

            if (cnt > 1)
            {
                for (double AngleEllips = CipStart; AngleEllips < 360; AngleEllips += AngleDelta)
                {
                    double a = AngleEllips * 2 * Math.PI / 360;

                    double c1 = rd * Math.Cos(a);
                    double c2 = rd * Math.Sin(a);
                    Point el1point = new Point(c1, c2);

                    Ellipse el1 = new Ellipse();
                    el1.Width = dy; el1.Height = dy;
                    // The circle is shifted by its polar coordinates through the left and top
                    // margins.
                    el1.Margin = new Thickness(el1point.X, el1point.Y, 0, 0);
                    el1.StrokeThickness = 1.5;
                    el1.Stroke = Brushes.Black;
                    Gcont.Children.Add(el1);
                }
            }
            if (isFut)
            {
                Ellipse el0fut = new Ellipse();
                el0fut.Width = 2 * dx1; el0fut.Height = 2 * dx1; el0fut.StrokeThickness = 1.5; el0fut.Stroke = Brushes.Green;
                Gcont.Children.Add(el0fut);
            }
            Ellipse el0 = new Ellipse();
            // With one pipe the red boundary matches the centre circle; otherwise its diameter is
            // 2 * dx.
            if (cnt == 1) { el0.Width = dy; el0.Height = dy; }
            else { el0.Width = 2 * dx; el0.Height = 2 * dx; }
            el0.StrokeThickness = 1; el0.Stroke = Brushes.Red; el0.StrokeDashArray.Add(12); el0.StrokeDashArray.Add(6);
            Gcont.Children.Add(el0);
        }
        public void SelectColor()
        {
            this.Background = Brushes.BlueViolet;
            grdtrb.Background = Brushes.BlueViolet;
            txt.Foreground = Brushes.White;
        }
        public void SELECT()
        {
            frm.GENER_OK();
            SelectColor();
        }

        private void BtnSel_Click(object sender, RoutedEventArgs e)
        {
            // ActiveSec is assigned before SELECT, so the form already sees this control when
            // GENER_OK runs.
            frm.ActiveSec = this;
            SELECT();
        }
    }
}
