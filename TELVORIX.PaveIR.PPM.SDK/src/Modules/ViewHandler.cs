/*
 * Callback for view registration and deletion, given the source and the diagram.
 */
namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
	public delegate void ViewHandler(object source, IModuleDiagram view);
}
