// Stand-in for ComponentOne for WPF (assembly C1.WPF): the combo box the specification views bind
// (ItemsSource, SelectedItem, SelectedValue, SelectedValuePath, DisplayMemberPath), here WPF's own.
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF")]

namespace C1.WPF
{
    public class C1ComboBox : ComboBox { }
}
