/*
 * Reads the tagged binary stream that Writer produces. Every item opens with an
 * Int16-length-prefixed ASCII name, and ReadInformation classifies it as one of five bracketed
 * section markers or as a data block. For a data block it also decodes the block header: block ID,
 * unit, type name and Int32 payload byte length. Only headers are consumed. Before the next
 * ReadInformation call, the caller must read the payload (with inherited BinaryReader methods,
 * ReadDataString or ReadDateTimeOffset) or pass over it with SkipData(DataByteLength); otherwise
 * the next name is taken from inside a payload.
 */
using System;
using System.IO;
using System.Text;

namespace TaggedDataStorage
{
    public sealed class Reader : BinaryReader
    {
        #region Constructors

        /// <summary>
        /// Opens an existing file read-only, so FileMode.Open throws if it is absent; the reader
        /// owns the stream and closes it when disposed.
        /// </summary>
        public Reader(string asFileFullPath)
            : this(new FileStream(asFileFullPath, FileMode.Open, FileAccess.Read))
        {
        }

        public Reader(Stream stream)
            : this(stream, false)
        {
        }

        public Reader(Stream stream, bool leaveOpen)
            : base(stream, new UTF8Encoding(), leaveOpen)
        {
            _utf8Encoding = new UTF8Encoding();
        }

        #endregion Constructors

        
        /// <summary>
        /// Decodes the header that follows a block name, in the order Writer emits it: Int16 block
        /// ID, unit name, data type name, Int32 payload byte length. Unknown unit or type names
        /// become UnitID.Undefined and TdsDataTypeID.TdsUndefined rather than failing.
        /// </summary>
        private void ReadBlockHeaders(TdsReadInfo info)
        {
            info.BlockID = this.ReadInt16();
            info.UnitName = this.ReadHeaderString();

            // Translate our name to an ID.
            info.UnitID = Unit.FromByteArray(info.UnitName);

            info.DataTypeName = this.ReadHeaderString();

            // Translate our name to an ID.
            info.DataTypeID = TdsDataType.FromByteArray(info.DataTypeName);

            info.DataByteLength = this.ReadInt32();


            // Array lengths are element counts derived from the byte length. For example, a
            // double-array of 24 bytes gives 3, and a timestamp-array of 36 bytes gives 3 at 12
            // bytes each. Scalar and unknown types leave IsArray false and ArrayLength 0.
            switch (info.DataTypeID)
            {
                case TdsDataTypeID.TdsBooleanArray:
                    info.IsArray = true;
                    info.ArrayLength = info.DataByteLength;//We don't write element length for boolean, therfore, we have to assume the data byte length is the number of elements in the array
                    break;

                case TdsDataTypeID.TdsByteArray:
                    info.IsArray = true;
                    info.ArrayLength = info.DataByteLength;
                    break;

                case TdsDataTypeID.TdsDoubleArray:
                    info.IsArray = true;
                    info.ArrayLength = info.DataByteLength / 8;
                    break;

                case TdsDataTypeID.TdsInt16Array:
                    info.IsArray = true;
                    info.ArrayLength = info.DataByteLength / 2;
                    break;

                case TdsDataTypeID.TdsInt32Array:
                    info.IsArray = true;
                    info.ArrayLength = info.DataByteLength / 4;
                    break;

                case TdsDataTypeID.TdsInt64Array:
                    info.IsArray = true;
                    info.ArrayLength = info.DataByteLength / 8;
                    break;

                case TdsDataTypeID.TdsSingleArray:
                    info.IsArray = true;
                    info.ArrayLength = info.DataByteLength / 4;
                    break;

                case TdsDataTypeID.TdsStringArray:
                    info.IsArray = true;
                    // String elements vary in size (an Int16 prefix plus UTF-8 bytes), so the
                    // count cannot be derived; -1 marks a non-empty array whose elements must be
                    // read until DataByteLength bytes are used.
                    if (info.DataByteLength == 0)
                    {
                        info.ArrayLength = 0;
                    }
                    else
                    {
                        info.ArrayLength = -1;
                    }
                    break;

                case TdsDataTypeID.TdsTimestampArray:
                    info.IsArray = true;
                    info.ArrayLength = info.DataByteLength / 12;
                    break;
            }

        }

        /// <summary>
        /// Reads the 12-byte timestamp layout: Int64 ticks, then Int32 UTC offset in minutes. The
        /// DateTimeOffset constructor throws if the offset is beyond ±14 hours.
        /// </summary>
        public DateTimeOffset ReadDateTimeOffset()
        {
            var ticks = this.ReadInt64();
            var offsetMinutes = this.ReadInt32();
            return new DateTimeOffset(ticks, TimeSpan.FromMinutes(offsetMinutes));
        }

        /// <summary>
        /// Reads an Int16 length, then that many bytes decoded as ASCII. A zero length returns an
        /// empty string, a negative length fails at array allocation, and a short read throws
        /// InvalidDataException.
        /// </summary>
        public string ReadHeaderString()
        {
            var byteCount = this.ReadInt16();
            if (byteCount == 0)
            {
                return "";
            }

            var bytes = new byte[byteCount];
            if (this.Read(bytes, 0, byteCount) != byteCount)
            {
                throw new InvalidDataException();
            }

            return System.Text.Encoding.ASCII.GetString(bytes);
        }

        public TdsReadInfo ReadInformation()
        {
            TdsReadInfo dataInfo = new TdsReadInfo();

            var name = this.ReadHeaderString();
            // Marker names match case-insensitively. Any other name, including an unrecognised
            // bracketed one, is treated as a block name, and the bytes after it are read as block
            // headers.
            switch (name.ToLowerInvariant())
            {
                case "[file-headers]":
                    dataInfo.PositionID = PositionID.FileHeadersSection;
                    dataInfo.PositionName = name;
                    dataInfo.SectionId = SectionId.FileHeaders;
                    break;
                case "[lookup-tables]":
                    dataInfo.PositionID = PositionID.LookupTablesSection;
                    dataInfo.PositionName = name;
                    dataInfo.SectionId = SectionId.LookupTables;
                    break;
                case "[data-headers]":
                    dataInfo.PositionID = PositionID.DataHeadersSection;
                    dataInfo.PositionName = name;
                    dataInfo.SectionId = SectionId.DataHeaders;
                    break;
                case "[data-source]":
                    dataInfo.PositionID = PositionID.DataSourceSection;
                    dataInfo.PositionName = name;
                    dataInfo.SectionId = SectionId.DataSource;
                    break;
                case "[log-data]":
                    dataInfo.PositionID = PositionID.LogDataSection;
                    dataInfo.PositionName = name;
                    dataInfo.SectionId = SectionId.LogData;
                    break;

                default :
                    dataInfo.PositionID = PositionID.DataBlock;
                    dataInfo.BlockName = name;
                    this.ReadBlockHeaders(dataInfo);
                    break;
            }

            return dataInfo;
        }

        /// <summary>
        /// Counterpart of Writer's string values: an Int16 byte count, then UTF-8 bytes. Zero gives
        /// an empty string and a short read throws InvalidDataException.
        /// </summary>
        public string ReadDataString()
        {
            var byteCount = ReadInt16();
            if (byteCount == 0)
            {
                return string.Empty;
            }
            var bytes = new byte[byteCount];
            if (Read(bytes, 0, byteCount) != byteCount)
            {
                throw new InvalidDataException();
            }
            return _utf8Encoding.GetString(bytes);
        }
        #region Data Handling
        /// <summary>
        /// Moves the stream forward from the current position, for example by DataByteLength to
        /// pass a block payload; this needs a seekable stream.
        /// </summary>
        public void SkipData(long byteCount)
        {
            this.BaseStream.Seek(byteCount, SeekOrigin.Current);
        }
        #endregion

        /// <summary>
        /// Default UTF8Encoding, which replaces invalid byte sequences with U+FFFD instead of
        /// throwing.
        /// </summary>
        private readonly UTF8Encoding _utf8Encoding;
    }
}
