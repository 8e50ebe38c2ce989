' Restores property values from an XML fragment read through an XPathNavigator, parsing every
' stored number and date with invariant culture so values read back the same on any machine. The
' collection overload finds each property's child element by its ID and hands that node to the
' single-property overload, with change notifications suppressed for the whole pass. The
' single-property overload either loads an array property from a mapped file named in the node, or
' parses a Value element or Array/Item children by the property's data type. It then applies a
' Unit attribute to numeric properties. The class has only shared members and a private
' constructor, so it is never instantiated and keeps no per-call state.
Option Strict On

Imports System.Drawing
Imports System.Globalization
Imports System.Xml.XPath
Imports LORDATIX.Units

''' -----------------------------------------------------------------------------
''' <summary>
''' Class that will read the specified properties from an XPathNavigator object
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class PropertiesXmlReader

    '----------------------------------------------------------------------------
    '   Members
    '----------------------------------------------------------------------------
    Private Shared ReadOnly _InvariantNumberFormat As NumberFormatInfo = NumberFormatInfo.InvariantInfo
    ''' <summary>
    ''' Both invariant formats are fetched once and reused by every parse, so a value such as 1.5 is
    ''' read with a period decimal separator even where the current culture uses a comma.
    ''' </summary>
    Private Shared ReadOnly _InvariantDateTimeFormat As DateTimeFormatInfo = DateTimeFormatInfo.InvariantInfo

#Region "  Properties  "

    '----------------------------------------------------------------------------
    '   Properties
    '----------------------------------------------------------------------------
    Private Shared ReadOnly Property InvariantNumberFormat As NumberFormatInfo
        Get
            Return _InvariantNumberFormat
        End Get
    End Property

    Private Shared ReadOnly Property InvariantDateTimeFormat As DateTimeFormatInfo
        Get
            Return _InvariantDateTimeFormat
        End Get
    End Property

#End Region
#Region "  Constructors  "
    '----------------------------------------------------------------------------
    '   Constructors
    '----------------------------------------------------------------------------
    Private Sub New()
    End Sub
#End Region
#Region "  Public Methods  "

    '----------------------------------------------------------------------------
    '   Methods
    '----------------------------------------------------------------------------
    Public Shared Sub LoadData(ByVal aoProperties As PropertyCollection, ByVal aoNode As XPathNavigator)
        ' Notifications stay off while the values are assigned, so loading does not raise a
        ' change event per property; they are switched back on once the loop ends, even if
        ' loading a property fails.
        aoProperties.AllowNotifications = False
        Dim loPropNode As XPathNavigator
        Try
        For Each loProperty As PropertyBase In aoProperties
            ' With an ID of 7 the query is Property[@ID=7], which searches only direct Property
            ' children of aoNode; if several match, the first in document order is used.
            loPropNode = aoNode.SelectSingleNode(String.Format("Property[@ID={0}]", loProperty.ID))
            ' A property with no stored element keeps its current value, so a fragment that covers
            ' only some properties still loads.
            If loPropNode Is Nothing Then _
                Continue For

            LoadData(loProperty, loPropNode)
        Next loProperty
        Finally
            aoProperties.AllowNotifications = True
        End Try
    End Sub

    Public Shared Sub LoadData(ByVal aoProperty As PropertyBase, ByVal aoNode As XPathNavigator)
        ' Starting at -1 and incrementing before each write puts the first item at index 0; only
        ' one array case runs per call, so the counter is never reused.
        Dim liIndex As Integer = -1

        ' A Nothing node leaves the property unchanged, so callers may pass the result of a failed
        ' SelectSingleNode directly.
        If aoNode Is Nothing Then Exit Sub

        Dim lsMapFilename As XPathNavigator
        Dim loArrayProp As ArrayPropertyBase = TryCast(aoProperty, ArrayPropertyBase)
        lsMapFilename = aoNode.SelectSingleNode("@MappedFilename")
        ' The MappedFilename attribute overrides inline data only for array properties; on a
        ' scalar property it is ignored and the Value element is parsed as usual.
        If loArrayProp IsNot Nothing AndAlso lsMapFilename IsNot Nothing Then
            loArrayProp.LoadMapping(lsMapFilename.Value)
        Else

            ' A data type with no matching Case leaves the value untouched, but the unit step
            ' below still runs. Scalar cases need a Value child, and parse errors propagate to the
            ' caller.
            Select Case aoProperty.DataType
                Case eDataType.DTBoolean
                    DirectCast(aoProperty, TGBoolean).SetValue(Boolean.Parse(aoNode.SelectSingleNode("Value").Value))
                ' Inherited variants share the plain type's branch, so their property objects must
                ' also be the plain class or the DirectCast throws.
                Case eDataType.DTByte, eDataType.DTInheritedByte
                    DirectCast(aoProperty, TGByte).SetValue(Byte.Parse(aoNode.SelectSingleNode("Value").Value, InvariantNumberFormat))
                Case eDataType.DTByteArray, eDataType.DTInheritedByteArray
                    Dim loItemIterator As XPathNodeIterator = aoNode.Select("Array/Item")
                    Dim loArray As TGByteArray = DirectCast(aoProperty, TGByteArray)
                    Dim loItem As XPathNavigator
                    ' The array is sized from the item count: three Item children give bounds 0 to
                    ' 2, and no items give an empty array, which is still passed to SetValues.
                    Dim looArray(loItemIterator.Count - 1) As Byte
                    For Each loItem In loItemIterator
                        liIndex += 1
                        looArray(liIndex) = Byte.Parse(loItem.Value, InvariantNumberFormat)
                    Next
                    loArray.SetValues(looArray)
                Case eDataType.DTColor
                    ' The colour is stored as a signed ARGB integer; for example -65536 is
                    ' FFFF0000 in hex, which FromArgb reads as opaque red.
                    DirectCast(aoProperty, TGColor).SetValue(Color.FromArgb(aoNode.SelectSingleNode("Value").ValueAsInt))
                Case eDataType.DTDateTime
                    ' The "s" pattern has no fraction or offset, so the parsed value has
                    ' DateTimeKind.Unspecified. Both writer overloads write the value as held,
                    ' so the clock time comes back as written.
                    DirectCast(aoProperty, TGDateTime).SetValue(DateTime.ParseExact(aoNode.SelectSingleNode("Value").Value, "s", InvariantDateTimeFormat))
                Case eDataType.DTDateTimeArray
                    Dim loItemIterator As XPathNodeIterator = aoNode.Select("Array/Item")
                    Dim loArray As TGDateTimeArray = DirectCast(aoProperty, TGDateTimeArray)
                    Dim loItem As XPathNavigator
                    Dim lotArray(loItemIterator.Count - 1) As DateTime
                    For Each loItem In loItemIterator
                        liIndex += 1
                        lotArray(liIndex) = DateTime.ParseExact(loItem.Value, "s", InvariantDateTimeFormat)
                    Next
                    loArray.SetValues(lotArray)
                Case eDataType.DTDouble
                    ' Default number styles allow a thousands separator, so "1,234.5" parses as
                    ' 1234.5 under the invariant format.
                    DirectCast(aoProperty, TGDouble).SetValue(Double.Parse(aoNode.SelectSingleNode("Value").Value, InvariantNumberFormat))
                Case eDataType.DTDoubleArray
                    Dim loItemIterator As XPathNodeIterator = aoNode.Select("Array/Item")
                    Dim loArray As TGDoubleArray = DirectCast(aoProperty, TGDoubleArray)
                    Dim loItem As XPathNavigator
                    Dim londArray(loItemIterator.Count - 1) As Double
                    For Each loItem In loItemIterator
                        liIndex += 1
                        londArray(liIndex) = Double.Parse(loItem.Value, InvariantNumberFormat)
                    Next
                    loArray.SetValues(londArray)
                Case eDataType.DTInt32, eDataType.DTInheritedInt32
                    ' Integer parsing allows no thousands separator, so "1,000" throws a
                    ' FormatException rather than giving 1000.
                    DirectCast(aoProperty, TGInt32).SetValue(Int32.Parse(aoNode.SelectSingleNode("Value").Value, InvariantNumberFormat))
                Case eDataType.DTInt32Array, eDataType.DTInheritedInt32Array
                    Dim loItemIterator As XPathNodeIterator = aoNode.Select("Array/Item")
                    Dim loArray As TGInt32Array = DirectCast(aoProperty, TGInt32Array)
                    Dim loItem As XPathNavigator
                    Dim loiArray(loItemIterator.Count - 1) As Integer
                    For Each loItem In loItemIterator
                        liIndex += 1
                        loiArray(liIndex) = Int32.Parse(loItem.Value, InvariantNumberFormat)
                    Next
                    loArray.SetValues(loiArray)
                Case eDataType.DTSingle
                    DirectCast(aoProperty, TGSingle).SetValue(Single.Parse(aoNode.SelectSingleNode("Value").Value, InvariantNumberFormat))
                Case eDataType.DTSingleArray
                    Dim loItemIterator As XPathNodeIterator = aoNode.Select("Array/Item")
                    Dim loArray As TGSingleArray = DirectCast(aoProperty, TGSingleArray)
                    Dim loItem As XPathNavigator
                    Dim loArray2(loItemIterator.Count - 1) As Single
                    For Each loItem In loItemIterator
                        liIndex += 1
                        loArray2(liIndex) = Single.Parse(loItem.Value, InvariantNumberFormat)
                    Next
                    loArray.SetValues(loArray2)
                Case eDataType.DTString
                    ' The element's text is taken as is, with no trimming or unescaping beyond
                    ' what the XML reader already did.
                    DirectCast(aoProperty, TGString).SetValue(aoNode.SelectSingleNode("Value").Value)
                Case eDataType.DTStringArray
                    Dim loItemIterator As XPathNodeIterator = aoNode.Select("Array/Item")
                    Dim loArray As TGStringArray = DirectCast(aoProperty, TGStringArray)
                    Dim loItem As XPathNavigator
                    Dim lsArray(loItemIterator.Count - 1) As String
                    For Each loItem In loItemIterator
                        liIndex += 1
                        ' Items are copied verbatim and keep their document order.
                        lsArray(liIndex) = loItem.Value
                    Next
                    loArray.SetValues(lsArray)
            End Select

        End If


        Dim loNumeric As INumericProperty
        ' The unit is applied after both paths, the mapped-file load and inline parsing, so every
        ' numeric property read here can take a unit.
        loNumeric = TryCast(aoProperty, INumericProperty)
        If loNumeric IsNot Nothing Then
            Dim loUnit As XPathNavigator
            loUnit = aoNode.SelectSingleNode("@Unit")
            If loUnit IsNot Nothing Then
                ' Converting a String to an enum with CType goes through its integer value, so the
                ' attribute must hold a number, such as Unit="3" for the member with value 3. That
                ' value then indexes the shared Units table.
                loNumeric.NumericInfo.Unit = UnitConversion.Units(CType(loUnit.Value, eUnit))
            End If
        End If

    End Sub
#End Region
End Class
