/*
 * An empty base class that DataModule's data type parameter is constrained to.
 */
using TELVORIX.PaveIR.PPM.SDK.Report;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
    public class ModuleDataBase
    {

        public ModuleDataBase()
        {
        }

    }
}
