Imports System.IO
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Xunit

Public Class ArrayAndStorageTests

    ''' <summary>
    ''' Each call gives a new folder name under the temp path, with a GUID written as 32 hex digits
    ''' and no dashes, so the mapped arrays of different tests never share a folder.
    ''' </summary>
    Private Shared Function MapFolder() As String
        Return Path.Combine(Path.GetTempPath(), "map" & Guid.NewGuid().ToString("N"))
    End Function

    <Fact>
    Public Sub DatsRecordWithNonAsciiNameReadsBack()
        Dim loProps As New PropertyCollection
        loProps.Add(1, "Température", eDataType.DTInt32)
        loProps.ItemAsInt32(1).SetValue(42)
        loProps.Add(2, "Width", eDataType.DTDouble)
        loProps.ItemAsDouble(2).SetValue(3.5)
        Dim loStream As New MemoryStream
        ' Passing True leaves the MemoryStream open after the writer is disposed, so it can be
        ' rewound and read below.
        Using loWriter As New BinaryWriter(loStream, Text.Encoding.UTF8, True)
            LORDATIX.Properties.TaggedDataStorage.Write(loProps, loWriter)
        End Using

        Dim loRead As New PropertyCollection
        loStream.Position = 0
        Using loReader As New BinaryReader(loStream)
            ' Write emits one record after another, and each starts with a four-byte "DATS" tag.
            ' The test reads that tag itself, then ReadSerialBlock reads the rest of the record,
            ' until the stream ends.
            While loStream.Position < loStream.Length
                Assert.Equal("DATS", Text.Encoding.ASCII.GetString(loReader.ReadBytes(4)))
                LORDATIX.Properties.TaggedDataStorage.ReadSerialBlock(loRead, loReader)
            End While
        End Using

        ' The accented name has to survive the UTF-8 write and read unchanged.
        Assert.Equal("Température", loRead.ItemAsInt32(1).Name)
        Assert.Equal(42, loRead.ItemAsInt32(1).GetValue())
        Assert.Equal(3.5, loRead.ItemAsDouble(2).GetValue())
    End Sub

    <Fact>
    Public Sub MappedDoubleArraysWithEqualValuesMatch()
        Dim lsFolder = MapFolder()
        ' Both arrays get the same folder, so both keep their values in files there. Using
        ' disposes both at the end of the block.
        Using loLeft As New TGDoubleArray(1, "Left", lsFolder), loRight As New TGDoubleArray(2, "Right", lsFolder)
            loLeft.NumericInfo.InitializeUnits(eUnit.Meters)
            loRight.NumericInfo.InitializeUnits(eUnit.Meters)
            loLeft.SetValues(New Double() {1.5, -2, 7})
            loRight.SetValues(New Double() {1.5, -2, 7})

            ' Both arrays carry the same unit and the same three values, so they must match.
            Assert.True(loLeft.ValuesMatch(loRight))
        End Using
    End Sub

    <Fact>
    Public Sub AppendInMemoryArrayToMappedArray()
        Dim loSource As New TGInt32Array(1, "Source")
        loSource.SetValues(New Integer() {4, 5})
        Using loTarget As New TGInt32Array(2, "Target", MapFolder())
            loTarget.SetValues(New Integer() {1, 2, 3})

            ' The in-memory source's values are expected after the mapped target's, giving 1 to 5
            ' in order.
            loTarget.Append(loSource)

            Assert.Equal(New Integer() {1, 2, 3, 4, 5}, loTarget.GetValues())
        End Using
    End Sub

    <Fact>
    Public Sub ReadOnlyArrayStoresTheSegmentItIsGiven()
        Dim loArray As New ReadOnlyArrayProperty(Of Integer)

        ' Offset 1 and count 2 pick {1, 2} out of {9, 1, 2, 9}, and only that slice must be
        ' stored.
        loArray.SetValues(New ArraySegment(Of Integer)(New Integer() {9, 1, 2, 9}, 1, 2))

        Assert.Equal(New Integer() {1, 2}, loArray.GetValues())
    End Sub
End Class
