/*
 * Writes tagged data files with Writer and walks them back with Reader. Each information record
 * read before a block is checked, and then its payload. Reading is sequential: each
 * ReadInformation reports section, position, block id, unit, type and array length, and the caller
 * must read or skip exactly that payload before the next record. The tests cover file headers,
 * typed arrays, variable-length string arrays, timestamps with offsets, unknown unit and type
 * codes, a truncated section name and a null string inside an array.
 */
using System;
using System.IO;
using TaggedDataStorage;
using Xunit;

public class ReaderWriterTests
{
    [Fact]
    public void FileWrittenByWriterReadsBackThroughReader()
    {
        var path = Path.GetTempFileName();
        var when = new DateTimeOffset(2020, 5, 1, 10, 0, 0, TimeSpan.FromHours(2));
        try
        {
            using (var w = new Writer(path))
            {
                // The file headers hold a signature string and an Int32 1, read back below.
                w.WriteFileHeaders();
                // A bracketed header string opens a section, which comes back as
                // DataHeadersSection.
                w.WriteHeaderString("[data-headers]");
                w.WriteDataBlock("station", 3, UnitID.Meters, new[] { 1.5, 2.5, -3.0 });
                w.WriteDataBlock("names", 4, new[] { "ab", "Straße" });
                w.WriteDataBlock("times", 5, new[] { when, when.AddMinutes(1) });
                w.WriteHeaderString("[log-data]");
                w.WriteValueBlock(3, 7.25);
            }
            using (var r = new Reader(path))
            {
                Assert.Equal(SectionId.FileHeaders, r.ReadInformation().SectionId);
                var info = r.ReadInformation();
                Assert.Equal("file-signature", info.BlockName);
                Assert.Equal(TdsDataTypeID.TdsString, info.DataTypeID);
                Assert.Equal("TaggedDataFormat", r.ReadDataString());
                info = r.ReadInformation();
                Assert.Equal(TdsDataTypeID.TdsInt32, info.DataTypeID);
                Assert.Equal(1, r.ReadInt32());
                Assert.Equal(PositionID.DataHeadersSection, r.ReadInformation().PositionID);

                info = r.ReadInformation();
                Assert.Equal(PositionID.DataBlock, info.PositionID);
                Assert.Equal((short)3, info.BlockID);
                Assert.Equal(UnitID.Meters, info.UnitID);
                Assert.Equal(TdsDataTypeID.TdsDoubleArray, info.DataTypeID);
                Assert.True(info.IsArray);
                Assert.Equal(3, info.ArrayLength);
                // The doubles follow the record in the order they were written.
                Assert.Equal(new[] { 1.5, 2.5, -3.0 }, new[] { r.ReadDouble(), r.ReadDouble(), r.ReadDouble() });

                info = r.ReadInformation();
                // String arrays report length -1 because their byte size varies, and
                // DataByteLength marks where the payload ends.
                Assert.Equal(-1, info.ArrayLength);
                var end = r.BaseStream.Position + info.DataByteLength;
                Assert.Equal("ab", r.ReadDataString());
                Assert.Equal("Straße", r.ReadDataString());
                // Reading both strings, including the non-ASCII one, must consume exactly the
                // payload.
                Assert.Equal(end, r.BaseStream.Position);

                info = r.ReadInformation();
                Assert.Equal(2, info.ArrayLength);
                Assert.Equal(when, r.ReadDateTimeOffset());
                // DateTimeOffset equality compares instants only, so the +2 hours offset is
                // checked separately.
                Assert.Equal(TimeSpan.FromHours(2), r.ReadDateTimeOffset().Offset);

                Assert.Equal(SectionId.LogData, r.ReadInformation().SectionId);
                // A value block is a short block id followed by the value.
                Assert.Equal((short)3, r.ReadInt16());
                Assert.Equal(7.25, r.ReadDouble());
                // Nothing may remain after the last value.
                Assert.Equal(r.BaseStream.Length, r.BaseStream.Position);
            }
        }
        finally { File.Delete(path); }
    }

    [Fact]
    public void UnknownCodesSkippedPayloadsAndTruncatedHeaders()
    {
        var ms = new MemoryStream();
        using (var w = new Writer(ms, true))
        {
            // Unit and type names the format does not know are written here, to see how they are
            // read back.
            w.WriteDataBlock("odd", 9, "FURLONG", "quad", new byte[] { 1, 2, 3 });
            w.WriteHeaderString("[LOOKUP-TABLES]");
            w.WriteHeaderString("[data-source]");
        }
        var bytes = ms.ToArray();
        using (var r = new Reader(new MemoryStream(bytes)))
        {
            var info = r.ReadInformation();
            Assert.Equal(UnitID.Undefined, info.UnitID);
            Assert.Equal(TdsDataTypeID.TdsUndefined, info.DataTypeID);
            Assert.False(info.IsArray);
            // Skipping by DataByteLength jumps over the three raw bytes to the next record.
            r.SkipData(info.DataByteLength);
            // The upper-case header name still maps to LookupTables.
            Assert.Equal(SectionId.LookupTables, r.ReadInformation().SectionId);
        }
        // The last header string lost its final byte: the reader must not hand back a shortened name.
        using (var r = new Reader(new MemoryStream(bytes, 0, bytes.Length - 1)))
        {
            var info = r.ReadInformation();
            r.SkipData(info.DataByteLength);
            r.ReadInformation();
            // Reading the truncated final header must throw, not return a shortened name.
            Assert.Throws<InvalidDataException>(() => r.ReadInformation());
        }
    }

    [Fact]
    public void NullStringInArrayReadsBackEmpty()
    {
        var ms = new MemoryStream();
        using (var w = new Writer(ms, true))
        {
            // The second array element is null.
            w.WriteDataBlock("names", 4, new[] { "ab", null });
        }
        using (var r = new Reader(new MemoryStream(ms.ToArray())))
        {
            var info = r.ReadInformation();
            var end = r.BaseStream.Position + info.DataByteLength;
            Assert.Equal("ab", r.ReadDataString());
            // The null comes back as an empty string, and the payload end still matches.
            Assert.Equal("", r.ReadDataString());
            Assert.Equal(end, r.BaseStream.Position);
        }
    }
}
