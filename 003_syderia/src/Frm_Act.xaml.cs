/*
 * Runs an image captcha on a 3×3 grid of buttons. Each button gets a bitmap of two or three
 * randomly coloured, randomly placed digits, and the digits drawn are kept as a string list in its
 * Tag. A digit that appears on enough buttons is then chosen, and the number of buttons holding it
 * is stored as the target. Clicking a button toggles its selection, which is recorded only as a
 * thick (4) or thin (1) border. After every click the status button reports success when all the
 * buttons containing the digit, and no others, are selected.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Media.TextFormatting;
using System.Globalization;
using System.Windows.Documents;
using System.Runtime.ExceptionServices;
using System.Windows.Controls.Primitives;

namespace syderia
{
    /// <summary>
    /// Логика взаимодействия для capcha.xaml
    /// </summary>
    public partial class Frm_Act : Window
    {
      
        private Random rnd = new Random();

        /// <summary>
        /// T4 marks a selected button and T1 an unselected one; selection is tested only by
        /// comparing BorderThickness with T4.
        /// </summary>
        Thickness T4 = new Thickness(4);
        Thickness T1 = new Thickness(1);
        
        Button[] btns;

        /// <summary>
        /// QNum is the digit asked about; ControlCount is how many buttons contain it, fixed when
        /// the question is generated.
        /// </summary>
        int QNum;
        int ControlCount;

        public Frm_Act()
        {
            InitializeComponent();

            btns = new Button[] { im11, im12, im13, im21, im22, im23, im31, im32, im33 };

            for(int i=0;i<btns.Length;i++)
            {
                btns[i].Foreground = new SolidColorBrush(Colors.Blue);
                // Passing true as handledEventsToo makes Q_Click run even if the click was already
                // marked handled.
                btns[i].AddHandler(Button.ClickEvent, new RoutedEventHandler(Q_Click), true);
            }
        }

        /// <summary>
        /// Generation waits for Loaded because the bitmaps take their size from ActualWidth and
        /// ActualHeight, which are zero before layout.
        /// </summary>
        private void Window_Loaded_1(object sender, RoutedEventArgs e)
        {
            GenerImges();
        }

        void GenerImges()
        {
            for(int i = 0;i<btns.Length;i++)
            {
                GenerImageForBtn(ref btns[i]);
                btns[i].Foreground = new SolidColorBrush(Colors.Blue);

                // Resetting every border to T1 clears all selections left from a previous round.
                btns[i].BorderThickness = T1;
            }

            // The question must follow image generation, since GenN and GetControlCount read the
            // new Tags.
            GenerQ();
        }

        void GenerQ()
        {
            // rnd.Next(90) / 10 yields a digit from 0 to 8.
            int Fnd = rnd.Next(90) / 10;
            QNum = GenN(Fnd);
            txtQ.Text = "Укажите изображения, которые содержат цифру " + QNum.ToString() + "?";

            ControlCount = GetControlCount();

        }

        int GetControlCount()
        {
            int Num = 0;
            for (int i = 0; i < btns.Length; i++)
            {
                if (isValid(btns[i], QNum)) Num++;
            }
            return Num;
        }

        int GetSelectBtnQ()
        {
            int Num = 0;
            for (int i = 0; i < btns.Length; i++)
            {
                if (btns[i].BorderThickness.Equals(T4) && isValid(btns[i], QNum)) Num++;
            }
            return Num;
        }

        int GetSelectBtnQ_not()
        {
            int Num = 0;
            for (int i = 0; i < btns.Length; i++)
            {
                if (btns[i].BorderThickness.Equals(T4) && !isValid(btns[i], QNum)) Num++;
            }
            return Num;
        }

        /// <summary>
        /// Returns Fnd once at least Find buttons (Find is 2 to 6) contain it, stopping the scan as
        /// soon as the count reaches Find; otherwise it recurses with a new random digit and a new
        /// Find. E.g. Find = 3 with the digit on buttons 1, 4 and 7 returns at the seventh button.
        /// </summary>
        int GenN(int Fnd)
        {
            int Find=2+rnd.Next(5);
            int cnt = 0;
            bool _StopFind = false;
            for (int i = 0; i < btns.Length; i++)
            {
                if (isValid(btns[i], Fnd)) cnt++;
                if (cnt == Find)
                {
                    _StopFind = true;
                    break;
                }
            }

            if (_StopFind) return Fnd;
            else return GenN(rnd.Next(90) / 10);
        }

        void GenerImageForBtn(ref Button b)
        {            
            List<string> lst = new List<string>();            
            b.Content= GenerNum(new Point(b.ActualWidth,b.ActualHeight),ref lst);
            b.Tag = lst;
        }

        private Image GenerNum(Point range,ref List<string> vals)
        {
            Image im = new Image();

            DrawingVisual drawingVisual = new DrawingVisual();
            DrawingContext drawingContext = drawingVisual.RenderOpen();

            // Each image holds 2 or 3 digits.
            int Cnt = 2 + RndInt(2);

            for (int i = 0; i < Cnt; i++)
            {
                // Font size runs from 30 to 49.
                int size = 30 + RndInt(20);

                string chr = RndChr();               
                FormattedText ft = new FormattedText(chr, new System.Globalization.CultureInfo("en-us"),
                FlowDirection.LeftToRight, new Typeface(this.FontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal),
                size, RndColor());

                // Random.Next throws on a negative argument, so a button must be at least twice
                // the font size wide and one font size tall; e.g. width 150 and size 40 give x
                // from 0 to 69.
                drawingContext.DrawText(ft, new Point(rnd.Next((int)range.X - size * 2), rnd.Next((int)range.Y - size)));
                // Tag entries follow drawing order and may repeat a digit.
                vals.Add(chr);
            }

            drawingContext.Close();
            // The bitmap's pixel size equals the button's current size.
            RenderTargetBitmap renderBitmap = new RenderTargetBitmap((int)range.X, (int)range.Y, 96d + 24, 96d, PixelFormats.Pbgra32);
            renderBitmap.Render(drawingVisual);
            im.Source = renderBitmap;

            return im;
        }

        private Brush RndColor()
        {
            // Each channel gets a value from 0 to 254.
            byte R = (byte)RndInt(255);
            byte G = (byte)RndInt(255);
            byte B = (byte)RndInt(255);
            return new SolidColorBrush(Color.FromRgb(R, G, B));
        }

        private int RndInt(int max)
        {
            int i = rnd.Next(max);
            return i;
        }
     
        private string RndChr()
        {
            int i = rnd.Next(10);
            return i.ToString();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {            
            GenerImges();
            BtnSend.Content = "Не решено";
        }

        /// <summary>
        /// Matches digits as strings against Num.ToString(); true if any drawn digit equals Num.
        /// </summary>
        private bool isValid(Button b, int Num)
        {
            List<string> tg = b.Tag as List<string>;

            List<string> o = tg.FindAll(x => x == Num.ToString());

            return o.Count > 0;
        }

        private void Q_Click(object sender, RoutedEventArgs e)
        {

            if (!(sender as Button).BorderThickness.Equals(T4)) (sender as Button).BorderThickness = T4;
            else (sender as Button).BorderThickness = T1;

            // Solved only when no selected button lacks the digit and the count of correctly
            // selected buttons equals ControlCount; e.g. with ControlCount 3, two right selections
            // plus one wrong one is not solved.
            if (GetSelectBtnQ_not() == 0)
            {
                if (GetSelectBtnQ() == ControlCount)
                {
                    BtnSend.Content = "Вы справились с заданием";
                }
                else
                {
                    BtnSend.Content = "Не решено";
                }
            }
            else
            {
                BtnSend.Content = "Не решено";
            }
        }
    }
}
