using System.Windows.Forms;

namespace TELVORIX.PaveIR.PPM.SDK
{
    /// <summary>
    /// A preferences page a report builder offers to the host.
    /// </summary>
    public class PluginPreferencesView : UserControl
    {
    }
}
