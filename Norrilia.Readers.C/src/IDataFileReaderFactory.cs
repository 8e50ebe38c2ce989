/*
 * Builds a FileSourceReader for a DataFileType from lookup tables and a mapping path.
 */
using LORDATIX;

namespace Norrilia.Readers
{
    public interface IDataFileReaderFactory
    {
        FileSourceReader CreateReader(LookupTables lookupTables, string mappingPath, DataFileType dataFileType);
    }
}
