/*
 * Selects a data file format; TaggedData is an alias with the same value as TDS.
 */
namespace Norrilia.Readers
{
    public enum DataFileType
    {
        TDS = 1,

        TaggedData = TDS
    }
}
