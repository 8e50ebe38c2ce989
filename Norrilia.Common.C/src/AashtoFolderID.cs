/*
 * Groups fixed folder identifier strings under named constants so callers can refer to them by
 * name.
 */
namespace Norrilia.Common
{
    public sealed class AashtoFolderID
    {
        public const string None = "";
        public const string Lift = "1649ECBF6950445BB3F1F50C257E270C";
        public const string Offset = "541595462CCC47D89DE39A9E2B5EDAB5";
        public const string DataLot = "3363BC5ED724437287C205E58D10A277";
    }
}
