/*
 * Builds FileSourceManagerPavelink instances that all share one file reader factory, one
 * LookupTables instance and one temp folder, while each manager gets its own list service bound to
 * the client passed in.
 */
using Norrilia.Readers.Pavelink;
namespace Norrilia.Readers
{
    public class FileSourceManagerPavelinkFactory
    {
        private readonly IDataFileReaderFactory _fileReaderFactory;
        private readonly string _tempPath;
        private readonly LookupTables _lookupTables;

        public FileSourceManagerPavelinkFactory(IDataFileReaderFactory dataFileReaderFactory,
                                                LookupTables lookupTables,
                                                string tempPath)
        {
            _fileReaderFactory = dataFileReaderFactory;
            _lookupTables = lookupTables;
            _tempPath = tempPath;
        }

        /// <summary>
        /// Each call makes a new manager; the shared LookupTables is set after construction through
        /// the object initializer, not through the constructor.
        /// </summary>
        public FileSourceManagerPavelink Create(Client client)
        {
            return new FileSourceManagerPavelink(_fileReaderFactory, new TdsListService(client), _tempPath)
            {
                LookupTables = _lookupTables
            };
        }
    }
}
