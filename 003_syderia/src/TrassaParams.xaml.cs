using System.Windows;
using System.Windows.Controls;

namespace syderia
{
    /// <summary>
    /// логика взаимодействия для TrassaParams.xaml
    /// </summary>
    public partial class TrassaParams : Window
    {
        /// <summary>
        /// The constructor adds no items, so TreeTrs starts empty.
        /// </summary>
        public TrassaParams()
        {
            InitializeComponent();
        }
    }
}
