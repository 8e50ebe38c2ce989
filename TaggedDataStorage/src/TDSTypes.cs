/*
 * Holds the vocabulary that Reader and Writer share: enums for data types, units, stream positions
 * and sections. Two static maps translate data type and unit IDs to and from the ASCII names
 * stored in the stream. Writer looks names up through ToByteArray, and Reader resolves them back
 * through FromByteArray, which matches case-insensitively and falls back to an Undefined value.
 * TdsReadInfo is the record that Reader.ReadInformation fills for each item it reads. The
 * remaining byte-backed enums are plain value sets numbered from 1.
 */
using System.Collections.Generic;
using System;
using System.Text;

namespace TaggedDataStorage
{
    /// <summary>
    /// Byte-backed with explicit values from 1, so the default 0 matches no member.
    /// </summary>
    public enum CompactionMode : byte
    {
        StaticCompaction = 1,
        Vibratory = 2,
        Oscillation = 3,
    }

    /// <summary>
    /// Values start at 1, so a default-initialised Comparison is none of the named cases.
    /// </summary>
    public enum Comparison
    {
        LessThan = 1,
        LessThanOrEqualTo = 2,
        EqualTo = 3,
        GreaterThanOrEqualTo = 4,
        GreaterThan = 5,
    }


    /// <summary>
    /// TdsUndefined is the default 0 and what TdsDataType.FromByteArray returns for an unknown
    /// name; it has no name in the map. Reader and Writer exchange the type's name, not this
    /// number. Each scalar member is followed by its array form, and only the array forms get
    /// special length handling in Reader.ReadBlockHeaders.
    /// </summary>
    public enum TdsDataTypeID
    {
        TdsUndefined,
        TdsByte,
        TdsByteArray,
        TdsInt16,
        TdsInt16Array,
        TdsInt32,
        TdsInt32Array,
        TdsInt64,
        TdsInt64Array,
        TdsSingle,
        TdsSingleArray,
        TdsDouble,
        TdsDoubleArray,
        TdsString,
        TdsStringArray,
        TdsTimestamp,
        TdsTimestampArray,
        TdsBoolean,
        TdsBooleanArray
    }

    /// <summary>
    /// "Set" of all know value types so that a specified value type be handled appropriately.
    /// </summary>
    public enum UnitID
    {
        /// <summary>
        /// Default value and the result of Unit.FromByteArray for an unmatched name. It has no
        /// entry in Unit's map, so Unit.ToByteArray throws for it.
        /// </summary>
        Undefined,
        /// <summary>
        /// Maps to "none", the same code Writer writes for a null or empty unit string.
        /// </summary>
        None,
        InternationalFeet,
        Meters,
        Celsius,
        Fahrenheit,
        SurveyFeet,
        Inches,
        MetersPerSecond,
        MetersPerMinute,
        FeetPerMinute,
        KilometersPerHour,
        MilesPerHour,
        Millimeters,
        Hertz,
        VPM,
        ShortTon,
        MetricTonne,
        Newton,
        PoundForce,
        KPsi,
        Centimeters,
        MegaPsi,
        MegaNewtonPerSqM,
        PoundsPerCuFoot,
        KilogramsPerCuMeter,
        Radian,
        Degree,
        InchesPerMile,
        MetersPerKM,
        MillimetersPerKM,
        Kilometers,
        InternationalMile,
    }

    /// <summary>
    /// # defines for identifying general positions within a data stream
    /// </summary>
    public enum PositionID
    {
        /// <summary>
        /// Default 0; Reader.ReadInformation always replaces it with one of the other members.
        /// </summary>
        Invalid = 0,
        FileHeadersSection,
        LookupTablesSection,
        DataHeadersSection,
        DataSourceSection,
        LogDataSection,
        /// <summary>
        /// Set for any item whose name is not one of the five section markers.
        /// </summary>
        DataBlock,
    }

    public enum SectionId
    {
        /// <summary>
        /// Default, and it stays in place for data blocks because Reader sets SectionId only for
        /// section markers.
        /// </summary>
        None,
        FileHeaders,
        LookupTables,
        DataHeaders,
        DataSource,
        LogData,
    }

    /// <summary>
    /// Stored as a byte with numbering from 1, leaving 0 unnamed.
    /// </summary>
    public enum GpsQuality : byte
    {
        Gps = 1,
        DifferentialGps = 2,
        PrecisePositioningSystem = 3,
        RealTimeKinetic = 4,
        FloatRealTimeKinetic = 5,
    }

    /// <summary>
    /// Reverse and Stationary take 2 and 3 implicitly after Forward = 1.
    /// </summary>
    public enum MachineDirection : byte
    {
        Forward = 1,
        Reverse,
        Stationary,
    }

    public static class TdsDataType
    {
        /// <summary>
        /// Fills the ID-to-name map once before first use. Every TdsDataTypeID except TdsUndefined
        /// gets a lowercase name, and array forms carry the suffix "-array".
        /// </summary>
        static TdsDataType()
        {
            _names = new Dictionary<TdsDataTypeID, string>();

            _names.Add(TdsDataTypeID.TdsBoolean, "boolean");
            _names.Add(TdsDataTypeID.TdsBooleanArray, "boolean-array");

            _names.Add(TdsDataTypeID.TdsByte, "byte");
            _names.Add(TdsDataTypeID.TdsByteArray, "byte-array");

            _names.Add(TdsDataTypeID.TdsDouble, "double");
            _names.Add(TdsDataTypeID.TdsDoubleArray, "double-array");

            _names.Add(TdsDataTypeID.TdsInt16, "int16");
            _names.Add(TdsDataTypeID.TdsInt16Array, "int16-array");

            _names.Add(TdsDataTypeID.TdsInt32, "int32");
            _names.Add(TdsDataTypeID.TdsInt32Array, "int32-array");

            _names.Add(TdsDataTypeID.TdsInt64, "int64");
            _names.Add(TdsDataTypeID.TdsInt64Array, "int64-array");

            _names.Add(TdsDataTypeID.TdsSingle, "single");
            _names.Add(TdsDataTypeID.TdsSingleArray, "single-array");

            _names.Add(TdsDataTypeID.TdsString, "string");
            _names.Add(TdsDataTypeID.TdsStringArray, "string-array");

            _names.Add(TdsDataTypeID.TdsTimestamp, "timestamp");
            _names.Add(TdsDataTypeID.TdsTimestampArray, "timestamp-array");
        }

        /// <summary>
        /// Returns the ASCII bytes of the type's name; for example, TdsInt32Array gives the 11
        /// bytes of "int32-array". TdsUndefined has no entry, so the dictionary indexer throws
        /// KeyNotFoundException.
        /// </summary>
        public static byte[] ToByteArray(TdsDataTypeID dataType)
        {
            return Encoding.ASCII.GetBytes(_names[dataType]);
        }

        /// <summary>
        /// Given a class of type string, determine it's associated TDspDataType ID
        /// </summary>
        /// <param name="bytes"></param>
        /// <returns></returns>
        public static TdsDataTypeID FromByteArray(string bytes)
        {
            // Linear scan ignoring case, so "INT16" and "int16" both give TdsInt16. A null or
            // unmatched name falls through to TdsUndefined.
            foreach (var pair in _names)
            {
                if (string.Equals(pair.Value, bytes, StringComparison.OrdinalIgnoreCase))
                {
                    return pair.Key;
                }
            }

            return TdsDataTypeID.TdsUndefined;
        }

        #region Data
        /// <summary>
        /// Written only by the static constructor and read-only afterwards, with one name per ID.
        /// </summary>
        private static readonly Dictionary<TdsDataTypeID, string> _names;
        #endregion
    }

    public static class Unit
    {
        /// <summary>
        /// Maps every UnitID except Undefined to an ASCII code, with "none" for UnitID.None. The
        /// codes differ even ignoring case, so FromByteArray's scan finds at most one match
        /// whatever the enumeration order.
        /// </summary>
        static Unit()
        {
            _names = new Dictionary<UnitID, string>();

            _names.Add(UnitID.None, "none");
            _names.Add(UnitID.Kilometers, "KM");
            _names.Add(UnitID.InternationalMile, "MI_I");
            _names.Add(UnitID.InternationalFeet, "FT_I");
            _names.Add(UnitID.Meters, "M");
            _names.Add(UnitID.Celsius, "CEL");
            _names.Add(UnitID.Fahrenheit, "DEGF");
            _names.Add(UnitID.Inches, "IN_I");
            _names.Add(UnitID.SurveyFeet, "FT_US");
            _names.Add(UnitID.Centimeters, "CM");
            _names.Add(UnitID.Millimeters, "MM");
            _names.Add(UnitID.Hertz, "HZ");
            _names.Add(UnitID.VPM, "HZ/MIN");
            _names.Add(UnitID.MetersPerSecond, "M/S");
            _names.Add(UnitID.MetersPerMinute, "M/MIN");
            _names.Add(UnitID.FeetPerMinute, "FT_I/MIN");
            _names.Add(UnitID.KilometersPerHour, "KM/HR");
            _names.Add(UnitID.MilesPerHour, "MI_I/HR");
            _names.Add(UnitID.ShortTon, "STON_AV");
            _names.Add(UnitID.MetricTonne, "TNE");
            _names.Add(UnitID.Newton, "N");
            _names.Add(UnitID.PoundForce, "LBF");
            _names.Add(UnitID.KPsi, "KPSI");
            _names.Add(UnitID.MegaPsi, "MPSI");
            _names.Add(UnitID.MegaNewtonPerSqM, "MN/M2");
            _names.Add(UnitID.PoundsPerCuFoot, "LB/FT_I3");
            _names.Add(UnitID.KilogramsPerCuMeter, "KG/M3");
            _names.Add(UnitID.Radian, "RAD");
            _names.Add(UnitID.Degree, "DEG");
            _names.Add(UnitID.InchesPerMile, "IN_I/MI_I");
            _names.Add(UnitID.MetersPerKM, "M/KM");
            _names.Add(UnitID.MillimetersPerKM, "MM/KM");
        }

        /// <summary>
        /// ASCII bytes of the unit code; for example, Kilometers gives "KM". Undefined is not in
        /// the map, so the indexer throws KeyNotFoundException.
        /// </summary>
        public static byte[] ToByteArray(UnitID aiUnitID)
        {
            return System.Text.Encoding.ASCII.GetBytes(_names[aiUnitID]);
        }

        public static UnitID FromByteArray(string Bytes)
        {
            // Case-insensitive scan, so "km" also resolves to Kilometers; a null or unknown code
            // gives UnitID.Undefined.
            foreach (var pair in _names)
            {
                if (string.Equals(pair.Value, Bytes, StringComparison.OrdinalIgnoreCase))
                {
                    return pair.Key;
                }
            }

            return UnitID.Undefined;
        }

        #region Data
        private static readonly Dictionary<UnitID, string> _names;
        #endregion Data
    }

    /// <summary>
    /// Result of one Reader.ReadInformation call. Section markers set only PositionID, PositionName
    /// and SectionId. Data blocks set PositionID, BlockName and the block fields, leaving
    /// PositionName empty and SectionId at None.
    /// </summary>
    public sealed class TdsReadInfo
    {
        public PositionID PositionID { get; set; }
        public string PositionName { get; set; } = "";
        public SectionId SectionId { get; set; }

        /// <summary>
        /// Null for section markers, since only the data block path assigns it.
        /// </summary>
        public string BlockName { get; set; }
        public short BlockID { get; set; }

        public string UnitName { get; set; } = "";
        public UnitID UnitID { get; set; }
        public string DataTypeName { get; set; } = "";
        public TdsDataTypeID DataTypeID { get; set; }
        /// <summary>
        /// Payload size in bytes after the header; passing it to Reader.SkipData steps over the
        /// payload.
        /// </summary>
        public int DataByteLength { get; set; }

        /// <summary>
        /// Element count for array types, -1 for a non-empty string array, and 0 for scalars or
        /// unknown types.
        /// </summary>
        public int ArrayLength { get; set; }
        public bool IsArray { get; set; }
    }
}
