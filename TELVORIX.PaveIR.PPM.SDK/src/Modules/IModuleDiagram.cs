using System;
using System.Windows.Forms;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
    public delegate void NoDiagramDataAvailableHandler(IModuleDiagram diagram);

	/// <summary>
	/// Marked obsolete, yet DataModule still types its view list and view events on it.
	/// </summary>
	[Obsolete]
	public interface IModuleDiagram
    {

		void Update(IDataAccess dataAccess);

        #region access

        System.Drawing.Icon DisplayIcon
        {
            get;
        }

        String DisplayName
        {
            get;
        }

        /// <summary>
        /// create a compatible shadow control for every control that provides image export capabilities
        /// </summary>
        Control[] getShadowControls();
        #endregion

        event NoDiagramDataAvailableHandler OnNoDataAvailable;

        /// <summary>
        /// module containing the diagram
        /// </summary>
        DataModule ParentModule { get; }
    }
}
