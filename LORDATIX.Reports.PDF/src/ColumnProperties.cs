namespace LORDATIX.Reports
{
    /// <summary>
    /// Keys of the DataColumn.ExtendedProperties that report tables carry for the grids and writers
    /// that show them. The display format (a .NET format string or a NumberFormatInfo) stands under
    /// the Integer key 0, as the callers that write the literal 0 (and Norrilia.WPFContent's PaverStopsV, which reads
    /// it) have it; the measurement (eDataSource) of a column under the Integer key 1, as Norrilia.WinForms's
    /// sublot grid reads it.
    /// </summary>
    public static class ExtendedPropertyName
    {
        public const int NumberFormat = 0;
        public const int ColumnMeasurement = 1;
    }

    /// <summary>Display-format key of a grid column; see <see cref="ExtendedPropertyName"/>.</summary>
    public static class GridColumnProperty
    {
        public const int FormatString = ExtendedPropertyName.NumberFormat;
    }

    /// <summary>Display-format key of a table column; see <see cref="ExtendedPropertyName"/>.</summary>
    public static class eFormatTypes
    {
        public const int NumberFormat = ExtendedPropertyName.NumberFormat;
    }
}
