/*
 * Code-behind for the spot test types view. It keeps a typed reference to its SpotTestTypesVM,
 * makes a right-click select the tree node under the mouse, and suppresses context menus for nodes
 * without commands. It also runs file dialogs for XML import and export. Each dialog handler opens
 * a telemetry activity, starts in the folder stored in Workspace.DialogPath, passes the chosen
 * file to the view model, and then saves that file's folder for the next dialog.
 */
using Microsoft.Win32;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Norrilia.Common;

namespace Norrilia.WPFContent
{
    /// <summary>
    /// Interaction logic for SpotTestTypesV.xaml
    /// </summary>
    public partial class SpotTestTypesV : UserControl
    {
        const string csName = "SpotTestTypesV";
        private SpotTestTypesVM ViewModel { get; set; }

        public SpotTestTypesV()
        {
            InitializeComponent();
        }

        private void UserControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Cached so the click handlers can reach the view model; a DataContext of any other
            // type leaves it null.
            ViewModel = this.DataContext as SpotTestTypesVM;
        }

        private void TreeViewItem_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Selecting and focusing the item on right-button down makes the context menu act on
            // the clicked node; marking the event handled stops it routing further.
            var treeViewItem = (Telerik.Windows.Controls.RadTreeViewItem)sender;
            treeViewItem.IsSelected = true;
            treeViewItem.Focus();
            e.Handled = true;
        }

        private void RadTreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            if (e.Source is ContentControl item)
            {
                var vm = item.Content as TreeNodeVMBase;
                // Handling the opening event cancels the menu, so nodes with an empty ItemCommands
                // list show nothing. If the content is not a TreeNodeVMBase, the null-conditional
                // yields null, which does not equal 0, so the menu opens.
                if (vm?.ItemCommands.Count == 0)
                {
                    e.Handled = true;
                }
            }
        }

        private void Import_Click(object sender, RoutedEventArgs e)
        {
            // The using declaration keeps the activity open until the method returns, so it spans
            // the dialog and the import.
            using var activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.Import_Click");

            var dlg = new OpenFileDialog();
            dlg.DefaultExt = ".xml";
            dlg.Filter = "XML Files|*.xml";
            dlg.InitialDirectory = Workspace.DialogPath;
            if (dlg.ShowDialog() == true)
            {
                ViewModel.Import_Execute(dlg.FileName);
                // The folder is saved only after the view model call returns and only if the user
                // confirmed; cancelling leaves DialogPath unchanged.
                Workspace.DialogPath = Path.GetDirectoryName(dlg.FileName);
            }
        }

        private void ExportAll_Click(object sender, RoutedEventArgs e)
        {
            using var activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.ExportAll_Click");

            var dlg = new SaveFileDialog();
            dlg.DefaultExt = ".xml";
            dlg.Filter = "XML Files|*.xml";
            dlg.InitialDirectory = Workspace.DialogPath;
            if (dlg.ShowDialog() == true)
            {
                ViewModel.ExportAll_Execute(dlg.FileName);
                Workspace.DialogPath = Path.GetDirectoryName(dlg.FileName);
            }
        }

        private void ExportSelected_Click(object sender, RoutedEventArgs e)
        {
            using var activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.ExportSelected_Click");

            var dlg = new SaveFileDialog();
            dlg.DefaultExt = ".xml";
            dlg.Filter = "XML Files|*.xml";
            dlg.InitialDirectory = Workspace.DialogPath;
            if (dlg.ShowDialog() == true)
            {
                ViewModel.ExportSelected_Execute(dlg.FileName);
                Workspace.DialogPath = Path.GetDirectoryName(dlg.FileName);
            }
        }
    }
}
