Imports System.Reflection
Imports System.Xml
Imports LORDATIX.Properties
Imports Xunit

Partial Public Class PropertyCollectionTests

    ''' <summary>
    ''' A local time saved into an existing document (the friend XmlNode overload) loads back as
    ''' the same time, as it does through the XmlWriter overload. The fault shows only where local
    ''' time is not UTC, e.g. with TZ=Europe/Berlin.
    ''' </summary>
    <Fact>
    Public Sub NodeWriterOutputLoadsBackTheSameLocalTimes()
        Dim ldtValue As New DateTime(2024, 7, 1, 14, 0, 0, DateTimeKind.Local)
        Dim loProps As New PropertyCollection
        loProps.Add(1, "Start", eDataType.DTDateTime)
        loProps.Add(2, "Stops", eDataType.DTDateTimeArray)
        loProps.ItemAs(Of TGDateTime)(1).SetValue(ldtValue)
        loProps.ItemAs(Of TGDateTimeArray)(2).SetValues(New DateTime() {ldtValue})
        Dim loDoc As New XmlDocument
        loDoc.LoadXml("<Properties><Property ID=""1""><Value/></Property><Property ID=""2""><Array/></Property></Properties>")
        GetType(PropertiesXmlWriter).GetMethod("Write", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
                                               {GetType(IEnumerable(Of PropertyBase)), GetType(XmlNode)}, Nothing).
            Invoke(Nothing, {loProps, loDoc.DocumentElement})

        Dim loRead As New PropertyCollection
        loRead.Add(1, eDataType.DTDateTime)
        loRead.Add(2, eDataType.DTDateTimeArray)
        PropertiesXmlReader.LoadData(loRead, loDoc.DocumentElement.CreateNavigator())
        Assert.Equal(ldtValue, loRead.ItemAs(Of TGDateTime)(1).GetValue())
        Assert.Equal(New DateTime() {ldtValue}, loRead.ItemAs(Of TGDateTimeArray)(2).GetValues())
    End Sub

End Class
