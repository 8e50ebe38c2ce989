using System.ComponentModel;
using System.Windows;
using LORDATIX.UI.Win;

namespace Norrilia.WPFContent
{
    /// <summary>
    /// Interaction logic for Sitelink2ServerV.xaml
    /// </summary>
    public partial class Sitelink2ServerV : WPFDialogWindow
    {
        private Sitelink2ServerVM ViewModel { get; }

        public Sitelink2ServerV(Sitelink2ServerVM viewModel)
        {
            InitializeComponent();

            ViewModel = viewModel;
            DataContext = viewModel;
            Closing += Sitelink2ServerV_Closing;
            Closed += Sitelink2ServerV_Closed;
        }

        /// <summary>
        /// Detach bindings before disposing so nothing binds to a disposed view model.
        /// </summary>
        private void Sitelink2ServerV_Closed(object sender, System.EventArgs e)
        {
            DataContext = null;
            ViewModel?.Dispose();
        }

        /// <summary>
        /// Veto the close while cancel is still allowed; the user must cancel first, so the window
        /// can't vanish under running work.
        /// </summary>
        private void Sitelink2ServerV_Closing(object sender, CancelEventArgs e)
        {
            if (ViewModel?.CancelCommand.CanExecute(null) == true)
            {
                e.Cancel = true;
            }
        }
    }
}
