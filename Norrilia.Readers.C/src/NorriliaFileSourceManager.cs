/*
 * Abstract FileSourceManager that adds a settable LookupTables; its virtual GetServer returns null
 * for any source unless a subclass overrides it.
 */
using LORDATIX;
using LORDATIX.GeoFramework;

namespace Norrilia.Readers
{
    public abstract class NorriliaFileSourceManager : FileSourceManager
    {

        #region Properties
        public LookupTables LookupTables { get; set; }
        #endregion

        public virtual ServerBase GetServer(FileSource aoSource)
        {
            return default;
        }
    }
}
