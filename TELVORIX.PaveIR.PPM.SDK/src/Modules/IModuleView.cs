/*
 * A module view for the user interface: icon, display name, tooltip, WinForms control and context
 * menu.
 */
using System.Windows.Forms;
using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
    public interface IModuleView
    {
        #region access

		Icon DisplayIcon { get; }

        string DisplayName { get; }

        string ToolTip { get; }

        UserControl View { get; }

        ContextMenuStrip ContextMenu { get; }

        #endregion
    }
}
