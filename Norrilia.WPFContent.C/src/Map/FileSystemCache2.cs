/*
 * Opens cached map tile files read-only on top of the Telerik file-system cache, and turns any
 * failure to open a file into an empty stream.
 */
using System.IO;
using Telerik.Windows.Controls.Map;

namespace Norrilia.WPFContent.Map
{
    public class FileSystemCache2 : FileSystemCache
    {
        public FileSystemCache2() { }


        public FileSystemCache2(string cachePath) : base(cachePath) { }

        protected override Stream OpenCacheStream(string fileName)
        {
            try 
            {
                // FileShare.ReadWrite lets the file open while another handle is reading or
                // writing it.
                return new FileStream(GetFullFilePath(fileName), FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            } catch
            {
                return Stream.Null;
            }
        }
    }
}
