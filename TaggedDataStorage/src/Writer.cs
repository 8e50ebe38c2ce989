/*
 * Writes the tagged binary format that Reader parses, through a BinaryWriter this class owns.
 * WriteFileHeaders emits the "[file-headers]" marker followed by signature and version blocks.
 * Each WriteDataBlock overload emits a self-describing block: ASCII name, Int16 block ID, unit,
 * data type name, Int32 payload byte length, then the payload. WriteValueBlock overloads emit only
 * an Int16 block ID and a raw value. BinaryWriter writes numbers little-endian. Payload strings
 * are Int16-prefixed UTF-8, names are Int16-prefixed ASCII, and timestamps are Int64 ticks plus
 * Int32 offset minutes.
 */
using System;
using System.IO;
using System.Text;

namespace TaggedDataStorage
{
    public sealed class Writer : IDisposable
    {
        #region Constructors
        /// <summary>
        /// FileMode.Create creates the file or truncates an existing one; the writer owns the
        /// stream and closes it on Dispose.
        /// </summary>
        public Writer(string fileFullPath)
            : this(new FileStream(fileFullPath, FileMode.Create, FileAccess.Write))
        {
        }

        public Writer(Stream stream)
            : this(stream, false)
        {
        }

        /// <summary>
        /// With leaveOpen false, disposing this writer also closes the stream.
        /// </summary>
        public Writer(Stream stream, bool leaveOpen)
        {
            this._utf8Encoding = new UTF8Encoding();
            this._binaryWriter = new BinaryWriter(stream, System.Text.Encoding.UTF8, leaveOpen);
        }
        #endregion Constructors

        #region Interface Hooks

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposing the BinaryWriter flushes it and closes the stream unless leaveOpen was set.
        /// disposedValue makes any later call a no-op.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    this._binaryWriter.Dispose();
                }
            }

            disposedValue = true;
        }
        #endregion Interface Hooks

        #region Write Headers

        /// <summary>
        /// Emits the section marker, then a string block "file-signature" and an int32 block
        /// "file-version" holding 1, both with block ID 0. The literal 1 is an int, so overload
        /// resolution picks the int overload and TdsInt32.
        /// </summary>
        public void WriteFileHeaders()
        {
            WriteHeaderString("[file-headers]");
            this.WriteDataBlock("file-signature", 0, "TaggedDataFormat");
            this.WriteDataBlock("file-version", 0, UnitID.None, 1);
        }

        /// <summary>
        /// Writes an Int16 byte count, then ASCII bytes, matching Reader.ReadHeaderString.
        /// Characters outside ASCII are encoded as '?', and Convert.ToInt16 throws
        /// OverflowException past 32,767 bytes.
        /// </summary>
        public void WriteHeaderString(string asData)
        {
            var bytes = System.Text.Encoding.ASCII.GetBytes(asData);
            _binaryWriter.Write(Convert.ToInt16(bytes.Length));
            _binaryWriter.Write(bytes);
        }

        /// <summary>
        /// Writes the name, block ID and a free-form unit string for the raw-bytes WriteDataBlock.
        /// It does not write the data type; that caller adds it next, keeping the order Reader
        /// expects.
        /// </summary>
        private void WriteDataBlockHeaders(string asName, short aiBlockID, string asUnit)
        {
            this.WriteHeaderString(asName);
            this._binaryWriter.Write(aiBlockID);

            //this is here just in case someone specifies "" instead of null for the char* function calls-- same for the other similar functions
            if (string.IsNullOrEmpty(asUnit))
            {
                this.WriteHeaderString("none");
            }
            else
            {
                this.WriteHeaderString(asUnit);
            }
        }

        /// <summary>
        /// After the name and ID, writes the unit code and the data type name, each Int16-prefixed
        /// ASCII taken from the lookup maps, in the order Reader.ReadBlockHeaders reads them. The
        /// Int32 byte length is left to the caller. UnitID.Undefined or TdsUndefined throw
        /// KeyNotFoundException after the name and ID are already written.
        /// </summary>
        public void WriteDataBlockHeaders(string asName, short aiBlockID, UnitID aiUnit, TdsDataTypeID aiDataTypeID)
        {
            this.WriteHeaderString(asName);
            this._binaryWriter.Write(aiBlockID);

            var unitBytes = Unit.ToByteArray(aiUnit);
            this._binaryWriter.Write(Convert.ToInt16(unitBytes.Length));
            this._binaryWriter.Write(unitBytes);

            var tdsBytes = TdsDataType.ToByteArray(aiDataTypeID);
            this._binaryWriter.Write(Convert.ToInt16(tdsBytes.Length));
            this._binaryWriter.Write(tdsBytes);
        }

        #endregion Write Headers

        #region Data Blocks - With Blok Headers...

        /// <summary>
        /// Accepts any unit and type name with an opaque payload. A null payload is recorded as
        /// length 0 with nothing after it, the same as an empty array.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, string asUnit, string asDataType, byte[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, asUnit);
            this.WriteHeaderString(asDataType);

            if (aoData == null)
            {
                this._binaryWriter.Write(0);
            }
            else
            {
                this._binaryWriter.Write(aoData.Length);
                this._binaryWriter.Write(aoData);
            }
        }

        #region data

        /// <summary>
        /// Writes a complete header with a declared payload length of 0, so Reader sees an empty
        /// block and array types get ArrayLength 0.
        /// </summary>
        public void WriteDataBlockForLog(string asName, short aiBlockID, UnitID aiUnit, TdsDataTypeID aiDataTypeID)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, aiDataTypeID);
            this._binaryWriter.Write(0);
        }

        #endregion data


        public void WriteDataBlock(string asName, short aiBlockID, string aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, UnitID.None, TdsDataTypeID.TdsString);
            // The payload is the 2-byte length prefix plus the UTF-8 bytes; for example,
            // "TaggedDataFormat" gives 2 + 16 = 18. This count must agree with what WriteDataValue
            // then emits.
            var byteCount = 2 + this._utf8Encoding.GetByteCount(aoData);

            this._binaryWriter.Write(byteCount);
            this.WriteDataValue(aoData);
        }


        /// <summary>
        /// BinaryWriter writes a bool as a single byte, matching the declared length of 1.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, bool data)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, UnitID.None, TdsDataTypeID.TdsBoolean);
            _binaryWriter.Write(1); //we need an element size to treat it like a data block header.
            _binaryWriter.Write(data);
        }

        /// <summary>
        /// The literal lengths in the scalar overloads are int, so they go out as the 4-byte Int32
        /// that Reader reads: 1 for byte, 8 for double and long, 4 for int and float, 2 for short.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, byte aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsByte);
            this._binaryWriter.Write(1);//1 byte
            this._binaryWriter.Write(aoData);
        }

        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, double aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsDouble);

            this._binaryWriter.Write(8);
            this._binaryWriter.Write(aoData);
        }

        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, int aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsInt32);

            this._binaryWriter.Write(4);
            this._binaryWriter.Write(aoData);
        }

        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, long aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsInt64);

            _binaryWriter.Write(8);
            _binaryWriter.Write(aoData);
        }

        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, float aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsSingle);

            this._binaryWriter.Write(4);
            this._binaryWriter.Write(aoData);
        }
        
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, short data)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsInt16);

            this._binaryWriter.Write(2);
            this._binaryWriter.Write(data);
        }

        /// <summary>
        /// An empty array writes length 0 and no payload, and a null array throws
        /// NullReferenceException at Length. Here the byte count equals the element count.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, byte[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsByteArray);
            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }
            this._binaryWriter.Write(aoData.Length);
            this._binaryWriter.Write(aoData);
        }

        /// <summary>
        /// The byte length is the element count times 4; for example, 3 ints give 12, which Reader
        /// divides back by 4. Elements are written one by one, in order.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, int[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsInt32Array);

            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }
            this._binaryWriter.Write(aoData.Length * 4);
            for (int i = 0; i < aoData.Length; i++)
            {
                this._binaryWriter.Write(aoData[i]);
            }
        }

        /// <summary>
        /// Two bytes per short, so 5 elements declare 10 bytes.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, short[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsInt16Array);

            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length * 2);
            for (int i = 0; i < aoData.Length; i++)
            {
                this._binaryWriter.Write(aoData[i]);
            }
        }

        /// <summary>
        /// Eight bytes per long; Reader divides the byte length by 8 to recover the count.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, long[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsInt64Array);

            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length * 8);
            for (int i = 0; i < aoData.Length; i++)
            {
                this._binaryWriter.Write(aoData[i]);
            }
        }

        /// <summary>
        /// Four bytes per float, the same per-element size as the int32 array.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, float[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsSingleArray);

            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length * 4);
            for (int i = 0; i < aoData.Length; i++)
            {
                this._binaryWriter.Write(aoData[i]);
            }
        }

        /// <summary>
        /// Eight bytes per double; for example, 3 values declare 24 bytes.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, double[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsDoubleArray);

            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length * 8);
            for (int i = 0; i < aoData.Length; i++)
            {
                this._binaryWriter.Write(aoData[i]);
            }
        }
        /// <summary>
        /// Each element is an Int16-prefixed UTF-8 string, so the length is 2 per element plus the
        /// encoded bytes. For example, ["ab", null, "é"] gives 6 + 2 + 0 + 2 = 10. Because elements
        /// vary in size, Reader reports ArrayLength -1.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, string[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, UnitID.None, TdsDataTypeID.TdsStringArray);

            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            int byteCount = aoData.Length * 2;
            for (int i = 0; i < aoData.Length; i++)
            {
                // Null elements add 0 here, and WriteDataValue writes only a zero prefix for them,
                // so the declared length and the emitted bytes stay equal.
                byteCount += aoData[i] == null ? 0 : this._utf8Encoding.GetByteCount(aoData[i]);
            }

            this._binaryWriter.Write(byteCount);

            for (int i = 0; i < aoData.Length; i++)
            {
                this.WriteDataValue(aoData[i]);
            }
        }

        /// <summary>
        /// One byte per bool, so the declared length also equals the element count, which is how
        /// Reader derives ArrayLength.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, UnitID aiUnit, bool[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, aiUnit, TdsDataTypeID.TdsBooleanArray);

            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length);// writing an element size to fit format, not used
            for (int i = 0; i < aoData.Length; i++)
            {
                _binaryWriter.Write(aoData[i]);
            }
        }

        /// <summary>
        /// Each timestamp takes 12 bytes; a 3-element array declares 36.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, DateTimeOffset[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, UnitID.None, TdsDataTypeID.TdsTimestampArray);

            //if there's no data, be sure we specified a byte count of zero.
            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length * 12); //write the byte count (aiDataPts * 12 bytes(long+int))
            for (int i = 0; i < aoData.Length; i++)
            {
                this.WriteDataValue(aoData[i]);
            }
        }
        /// <summary>
        /// DateTime values get offset 0 whatever their Kind, so Reader rebuilds them as
        /// DateTimeOffset at UTC+0 with the same clock ticks.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, DateTime[] aoData)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, UnitID.None, TdsDataTypeID.TdsTimestampArray);

            //if there's no data, be sure we specified a byte count of zero.
            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length * 12); //write the byte count (aiDataPts * 12 bytes(long+int))
            for (int i = 0; i < aoData.Length; i++)
            {
                this.WriteDataValue(aoData[i]);
            }
        }

        /// <summary>
        /// All elements share one offset, converted to whole minutes; for example, 5 h 30 min gives
        /// 330.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, DateTime[] aoData, TimeSpan aoUtcOffset)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, UnitID.None, TdsDataTypeID.TdsTimestampArray);

            //if there's no data, be sure we specified a byte count of zero.
            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length * 12); //write the byte count (aiDataPts * 12 bytes(long+int))
            for (int i = 0; i < aoData.Length; i++)
            {
                this.WriteDataValue(aoData[i], aoUtcOffset);
            }
        }

        /// <summary>
        /// Takes the offset directly as minutes. Reader's DateTimeOffset constructor rejects values
        /// beyond ±840 minutes.
        /// </summary>
        public void WriteDataBlock(string asName, short aiBlockID, DateTime[] aoData, int aiUTCOffsetMinutes)
        {
            this.WriteDataBlockHeaders(asName, aiBlockID, UnitID.None, TdsDataTypeID.TdsTimestampArray);

            //if there's no data, be sure we specified a byte count of zero.
            if (aoData.Length == 0)
            {
                this._binaryWriter.Write(0);
                return;
            }

            this._binaryWriter.Write(aoData.Length * 12); //write the byte count (aiDataPts * 12 bytes(long+int))
            for (int i = 0; i < aoData.Length; i++)
            {
                this.WriteDataValue(aoData[i], aiUTCOffsetMinutes);
            }
        }

        #endregion Data Blocks - With Blok Headers...

        #region Data Blocks - without block headers...
        /// <summary>
        /// Value blocks carry only the Int16 block ID and the raw value, with no name, unit, type
        /// or length. Decoding or skipping one therefore needs the value type for that ID to be
        /// known already.
        /// </summary>
        public void WriteValueBlock(short aiBlockID, bool aoData)
        {
            _binaryWriter.Write(aiBlockID);
            WriteDataValue(aoData);
        }
       
        public void WriteValueBlock(short aiBlockID, byte aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this._binaryWriter.Write(aoData);
        }

        /// <summary>
        /// DateTime values go out as 12 bytes with offset 0, the layout Reader.ReadDateTimeOffset
        /// consumes.
        /// </summary>
        public void WriteValueBlock(short aiBlockID, DateTime aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this.WriteDataValue(aoData);
        }

        public void WriteValueBlock(short aiBlockID, DateTime aoData, TimeSpan aoUtcOffset)
        {
            this._binaryWriter.Write(aiBlockID);
            this.WriteDataValue(aoData, aoUtcOffset);
        }

        public void WriteValueBlock(short aiBlockID, DateTime aoData, int aiUTCOffsetMinutes)
        {
            this._binaryWriter.Write(aiBlockID);
            this.WriteDataValue(aoData, aiUTCOffsetMinutes);
        }

        public void WriteValueBlock(short aiBlockID, DateTimeOffset aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this.WriteDataValue(aoData);
        }

        public void WriteValueBlock(short aiBlockID, double aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this._binaryWriter.Write(aoData);
        }
        
        public void WriteValueBlock(short aiBlockID, short aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this._binaryWriter.Write(aoData);
        }
        
        public void WriteValueBlock(short aiBlockID, int aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this._binaryWriter.Write(aoData);
        }

        public void WriteValueBlock(short aiBlockID, long aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this._binaryWriter.Write(aoData);
        }

        public void WriteValueBlock(short aiBlockID, float aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this._binaryWriter.Write(aoData);
        }
     
        /// <summary>
        /// Uses the length-prefixed UTF-8 form that ReadDataString expects; null or empty strings
        /// give just a zero prefix.
        /// </summary>
        public void WriteValueBlock(short aiBlockID, string aoData)
        {
            this._binaryWriter.Write(aiBlockID);
            this.WriteDataValue(aoData);
        }
        #endregion Data Blocks - without block headers...

        #region Data Handling
        private void WriteDataValue(bool aoData)
        {
            this._binaryWriter.Write(aoData);
        }

        /// <summary>
        /// Offset 0 is written as an Int32, so every timestamp stays at 12 bytes.
        /// </summary>
        private void WriteDataValue(DateTime aoData)
        {
            this._binaryWriter.Write(aoData.Ticks);
            this._binaryWriter.Write(0);
        }

        private void WriteDataValue(DateTime aoData, int aiUTCOffsetMinutes)
        {
            this._binaryWriter.Write(aoData.Ticks);
            this._binaryWriter.Write(aiUTCOffsetMinutes);
        }

        /// <summary>
        /// Convert.ToInt32 rounds fractional minutes to the nearest whole number, with ties going
        /// to even, and throws OverflowException outside the Int32 range.
        /// </summary>
        private void WriteDataValue(DateTime aoData, TimeSpan aoUtcOffset)
        {
            this._binaryWriter.Write(aoData.Ticks);
            this._binaryWriter.Write(Convert.ToInt32(aoUtcOffset.TotalMinutes));
        }

        /// <summary>
        /// Stores the clock-time ticks together with the value's own offset, so
        /// Reader.ReadDateTimeOffset recreates the same instant and offset.
        /// </summary>
        private void WriteDataValue(DateTimeOffset aoData)
        {
            this._binaryWriter.Write(aoData.Ticks);
            this._binaryWriter.Write(Convert.ToInt32(aoData.Offset.TotalMinutes));
        }

        /// <summary>
        /// Null and empty strings both become a bare zero-length prefix, which Reader returns as an
        /// empty string.
        /// </summary>
        private void WriteDataValue(string data)
        {
            if (string.IsNullOrEmpty(data))
            {
                this._binaryWriter.Write((short)0);
                return;
            }
            
            // The Int16 prefix holds at most 32,767, so a longer UTF-8 encoding is rejected before
            // any byte of this value is written.
            const short maxLength = short.MaxValue;
            byte[] bytes = this._utf8Encoding.GetBytes(data);
            if (bytes.Length > maxLength)
            {
                throw new ArgumentException($"The length of the encoded '{nameof(data)}' exceeds {maxLength} bytes.", nameof(data));
            }

            this._binaryWriter.Write(Convert.ToInt16(bytes.Length));
            this._binaryWriter.Write(bytes);
        }
        #endregion

        #region Data
        private readonly BinaryWriter _binaryWriter;
        private bool disposedValue;
        /// <summary>
        /// Used both to size string payloads and to encode them, so the declared lengths match the
        /// written bytes.
        /// </summary>
        private readonly UTF8Encoding _utf8Encoding;
        #endregion Data
    }
}
