/*
 * Passes key "4" to ServerBase and adds no properties or members of its own.
 */
using LORDATIX.Properties;

namespace Norrilia.Readers {
    public class VoegeleServer : ServerBase {
        private const string _key = "4";

        public VoegeleServer() : base(_key) { }
    }
}
