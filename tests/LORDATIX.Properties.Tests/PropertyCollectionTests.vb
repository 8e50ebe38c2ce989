Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Xunit

Public Class PropertyCollectionTests

    ''' <summary>
    ''' A foot is exactly 0.3048 m, so one meter is about 3.2808 feet.
    ''' </summary>
    Private Const cfFeetPerMeter As Double = 1 / 0.3048

    ''' <summary>A width and offsets in meters (feet in the US system), a name, counts and tags.</summary>
    Private Shared Function Sample() As PropertyCollection
        Dim loProps As New PropertyCollection
        loProps.Add(1, "Width", eDataType.DTDouble)
        loProps.Add(2, "Name", eDataType.DTString)
        loProps.Add(3, "Offsets", eDataType.DTDoubleArray)
        loProps.Add(4, "Counts", eDataType.DTInt32Array)
        loProps.Add(5, "Tags", eDataType.DTStringArray)
        ' With True the value's unit is Meters, as AssertSample checks. SetUnitSystem(False) later
        ' switches it to Feet.
        loProps.ItemAsDouble(1).NumericInfo.InitializeUnits(True, eUnit.Feet, eUnit.Meters)
        loProps.ItemAsDouble(1).SetValue(3.5)
        ' The <, > and & must be escaped on the way out and restored on load.
        loProps.ItemAsString(2).SetValue("Lane <1> & 2")
        loProps.ItemAsDoubleArray(3).NumericInfo.InitializeUnits(True, eUnit.Feet, eUnit.Meters)
        loProps.ItemAsDoubleArray(3).SetValues(New Double() {0.5, -1.25})
        loProps.ItemAsInt32Array(4).SetValues(New Integer() {7, 8, 9})
        loProps.ItemAsStringArray(5).SetValues(New String() {"a", "b"})
        Return loProps
    End Function

    ''' <summary>
    ''' Both double properties are checked for the Meters unit. The Int32 and string arrays are
    ''' checked for values only.
    ''' </summary>
    Private Shared Sub AssertSample(aoProps As PropertyCollection)
        Assert.Equal(3.5, aoProps.ItemAsDouble(1).GetValue())
        Assert.Equal(eUnit.Meters, aoProps.ItemAsDouble(1).NumericInfo.Unit.ID)
        Assert.Equal("Lane <1> & 2", aoProps.ItemAsString(2).GetValue())
        Assert.Equal(New Double() {0.5, -1.25}, aoProps.ItemAsDoubleArray(3).GetValues())
        Assert.Equal(eUnit.Meters, aoProps.ItemAsDoubleArray(3).NumericInfo.Unit.ID)
        Assert.Equal(New Integer() {7, 8, 9}, aoProps.ItemAsInt32Array(4).GetValues())
        Assert.Equal(New String() {"a", "b"}, aoProps.ItemAsStringArray(5).GetValues())
    End Sub

    <Fact>
    Public Sub XmlWriterOutputLoadsBackWithValuesAndUnits()
        Dim loProps = Sample()
        ' The boolean is added here rather than in Sample, so the DATS test does not carry it.
        loProps.Add(6, "Done", eDataType.DTBoolean)
        loProps.ItemAsBoolean(6).SetValue(True)
        Dim loText As New StringWriter
        Using loWriter = XmlWriter.Create(loText)
            ' Write emits only the property elements, so the caller opens and closes the root
            ' element itself.
            loWriter.WriteStartElement("Properties")
            PropertiesXmlWriter.Write(loProps, loWriter)
            loWriter.WriteEndElement()
        End Using

        ' The target knows only IDs and types; values and units come from the document.
        Dim loRead As New PropertyCollection
        For Each loProp In loProps
            ' Only the ID and type are copied. Names, units and values must all come from the XML.
            loRead.Add(loProp.ID, loProp.DataType)
        Next
        Dim loNav = New XPathDocument(New StringReader(loText.ToString())).CreateNavigator()
        ' Moves from the document root onto the Properties element, which is where LoadData reads
        ' its children.
        loNav.MoveToFirstChild()
        PropertiesXmlReader.LoadData(loRead, loNav)

        AssertSample(loRead)
        ' A true boolean reads back as "Yes" through ToString.
        Assert.Equal("Yes", loRead.ItemAsBoolean(6).ToString())
    End Sub

    <Fact>
    Public Sub DatsRecordsRebuildTheCollection()
        Dim loProps = Sample()
        ' 200 fits in a Byte, so it must come back as 200 after widening.
        Dim loBytes As New TGByteArray(9, "Passes")
        loBytes.SetValues(New Byte() {3, 200})
        loProps.Add(loBytes)
        Dim loStream As New MemoryStream
        Using loWriter As New BinaryWriter(loStream, Text.Encoding.UTF8, True)
            LORDATIX.Properties.TaggedDataStorage.Write(loProps, loWriter)
        End Using

        ' Records of unknown IDs create their property; a byte array stored for an ID that is
        ' already an Int32 array is widened into it.
        Dim loRead As New PropertyCollection
        ' Only ID 9 is added beforehand. Every other ID is created from its own record.
        loRead.Add(9, eDataType.DTInt32Array)
        loStream.Position = 0
        Using loReader As New BinaryReader(loStream)
            While loStream.Position < loStream.Length
                Assert.Equal("DATS", Text.Encoding.ASCII.GetString(loReader.ReadBytes(4)))
                LORDATIX.Properties.TaggedDataStorage.ReadSerialBlock(loRead, loReader)
            End While
        End Using

        AssertSample(loRead)
        ' The name comes from the stored record, because loRead never added ID 3.
        Assert.Equal("Offsets", loRead.ItemAsDoubleArray(3).Name)
        Assert.Equal(New Integer() {3, 200}, loRead.ItemAsInt32Array(9).GetValues())
    End Sub

    <Fact>
    Public Sub SetUnitSystemConvertsNumericValuesOnceAndBack()
        Dim loProps = Sample()

        loProps.SetUnitSystem(False)
        ' The second call with the same system must not convert again. 3.5 m becomes about 11.48
        ' ft after the first call, not about 37.67 ft after two.
        loProps.SetUnitSystem(False)
        Assert.Equal(eUnit.Feet, loProps.ItemAsDouble(1).NumericInfo.Unit.ID)
        Assert.Equal(3.5 * cfFeetPerMeter, loProps.ItemAsDouble(1).GetValue(), 9)
        ' -1.25 m becomes about -4.101 ft, compared to 9 decimals.
        Assert.Equal(-1.25 * cfFeetPerMeter, loProps.ItemAsDoubleArray(3).GetValue(1), 9)
        ' A converted copy in another unit leaves the stored values alone.
        Assert.Equal(0.5, loProps.ItemAsDoubleArray(3).GetValues(eUnit.Meters)(0), 9)
        ' The stored value stays in feet, about 1.6404, even after the converted copy above.
        Assert.Equal(0.5 * cfFeetPerMeter, loProps.ItemAsDoubleArray(3).GetValue(0), 9)
        ' Int32 arrays carry no unit and keep their values.
        Assert.Equal(New Integer() {7, 8, 9}, loProps.ItemAsInt32Array(4).GetValues())

        ' Switching back converts the feet values to meters, so the 3.5 m width returns within 9
        ' decimals.
        loProps.SetUnitSystem(True)
        Assert.Equal(eUnit.Meters, loProps.ItemAsDouble(1).NumericInfo.Unit.ID)
        Assert.Equal(3.5, loProps.ItemAsDouble(1).GetValue(), 9)
    End Sub
End Class
