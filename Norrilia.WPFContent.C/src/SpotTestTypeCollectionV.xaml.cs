using System.Windows.Controls;

namespace Norrilia.WPFContent
{
    /// <summary>
    /// Interaction logic for SpotTestTypeCollectionV.xaml
    /// </summary>
    public partial class SpotTestTypeCollectionV : UserControl
    {
        /// <summary>
        /// Plain view; its DataContext is expected to be a SpotTestTypeCollectionVM.
        /// </summary>
        public SpotTestTypeCollectionV()
        {
            InitializeComponent();
        }
    }
}
