Option Strict On

Imports System.Globalization
Imports System.Xml
Imports LORDATIX.Units

''' -----------------------------------------------------------------------------
''' <summary>
''' Class that will write the specified properties to an XmlWriter object
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class PropertiesXmlWriter

    '----------------------------------------------------------------------------
    '   Members
    '----------------------------------------------------------------------------
    Private Const csSingleFormat As String = "G9"
    ''' <summary>
    ''' G9 and G17 give enough significant digits for Single and Double to read back exactly.
    ''' For example, the Double 0.1 is written as 0.10000000000000001.
    ''' </summary>
    Private Const csDoubleFormat As String = "G17"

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
    Public Shared Sub Write(ByVal aoProperties As IEnumerable(Of PropertyBase), ByVal aoWriter As XmlWriter)
        ' Each property becomes its own Property element, written in the order the collection
        ' yields them. No enclosing element is opened or closed here, so the caller owns the
        ' parent element that is later passed to LoadData as the node to search. An empty
        ' collection writes nothing.
        For Each loProperty As PropertyBase In aoProperties
            Write(loProperty, aoWriter)
        Next loProperty
    End Sub

    ''' <summary>
    ''' Produces one Property element in the layout LoadData(PropertyBase, XPathNavigator) parses:
    ''' identifying attributes, an optional Unit, then either a MappedFilename attribute or one
    ''' Value or Array child chosen by DataType. The element is opened and closed within this call,
    ''' so repeated calls stay at the same writer depth.
    ''' </summary>
    Public Shared Sub Write(ByVal aoProperty As PropertyBase, ByVal aoWriter As XmlWriter)
        With aoWriter

            ' The element name must stay "Property", since the reader and the XmlNode overload
            ' both find nodes with the XPath "Property[@ID=...]".
            .WriteStartElement("Property")
            ' The ID is written with the invariant culture so the reader's ID match finds the
            ' same text.
            .WriteAttributeString("ID", aoProperty.ID.ToString(CultureInfo.InvariantCulture))
            ' LoadData reads back neither Name nor DataType. It matches on ID alone and takes the
            ' type from the property object, so these two attributes only describe the value for
            ' someone reading the file.
            .WriteAttributeString("Name", aoProperty.Name)
            ' The data type is stored as its integer value, not its enum name.
            .WriteAttributeString("DataType", CStr(CType(aoProperty.DataType, Int32)))

            Dim loNumeric As INumericProperty
            Dim loArrayProperty As ArrayPropertyBase
            ' The two casts are independent, so a property that is both numeric and an array gets
            ' the Unit attribute and can still take the mapped path below.
            loArrayProperty = TryCast(aoProperty, ArrayPropertyBase)
            loNumeric = TryCast(aoProperty, INumericProperty)
            ' XmlWriter accepts attributes only before any child element is started. Unit and
            ' MappedFilename must therefore be written before the Value or Array children
            ' below.
            If (loNumeric IsNot Nothing) AndAlso (loNumeric.NumericInfo.HasUnits) Then
                ' The unit's ID is written as plain invariant digits. For example, an ID whose
                ' integer value is 12 is written as "12", which the reader turns back into the
                ' enum with CType.
                .WriteAttributeString("Unit", Convert.ToString(CType(loNumeric.NumericInfo.Unit.ID, Int32), CultureInfo.InvariantCulture))
            End If

            ' A mapped array stores only the file name, so its buffered writes are flushed into
            ' that file. The element is closed here and the method returns, so no values are
            ' written inline.
            If (loArrayProperty IsNot Nothing) AndAlso (loArrayProperty.IsMapped) Then
                loArrayProperty.MappedFile.Flush()
                ' The reader passes this name to LoadMapping when it finds the attribute, in place
                ' of parsing any children.
                .WriteAttributeString("MappedFilename", loArrayProperty.DataFilename)
                ' The Property element is closed here because Exit Sub skips the closing call at
                ' the end of the method.
                .WriteEndElement()
                Exit Sub
            End If

            ' Each case casts with DirectCast, so the property's runtime type must match its
            ' DataType or an InvalidCastException is thrown. A DataType that no case lists leaves
            ' the element with its attributes only.
            Select Case aoProperty.DataType
                Case eDataType.DTBoolean
                    With DirectCast(aoProperty, TGBoolean)
                        ' Boolean.ToString yields "True" or "False", which Boolean.Parse in the
                        ' reader accepts.
                        aoWriter.WriteElementString("Value", .GetValue.ToString(CultureInfo.InvariantCulture))
                    End With
                Case eDataType.DTByte, eDataType.DTInheritedByte
                    With DirectCast(aoProperty, TGByte)
                        aoWriter.WriteElementString("Value", .GetValue.ToString(CultureInfo.InvariantCulture))
                    End With
                ' An array is written as one Array element holding an Item per value, the shape
                ' the reader selects with "Array/Item" and counts to size its buffer. If
                ' UpperBound is below zero the loop does not run, and the empty Array element
                ' reads back as an empty array.
                Case eDataType.DTByteArray
                    With DirectCast(aoProperty, TGByteArray)
                        aoWriter.WriteStartElement("Array")
                        ' Items are written in index order, and the reader stores them by
                        ' position. With UpperBound 2, the values at 0, 1 and 2 come back at the
                        ' same indices.
                        For liIndex As Int32 = 0 To .UpperBound
                            aoWriter.WriteElementString("Item", .GetValue(liIndex).ToString(CultureInfo.InvariantCulture))
                        Next liIndex
                        aoWriter.WriteEndElement()
                    End With
                Case eDataType.DTColor
                    With DirectCast(aoProperty, TGColor)
                        ' ToArgb packs alpha, red, green and blue into one signed Int32, so a
                        ' color with alpha 255 comes out negative. Opaque white, for instance, is
                        ' written as -1.
                        aoWriter.WriteElementString("Value", .GetValue.ToArgb.ToString(CultureInfo.InvariantCulture))
                    End With
                Case eDataType.DTDateTime
                    With DirectCast(aoProperty, TGDateTime)
                        ' The "s" pattern writes the value as held, with no time-zone offset
                        ' and no fractional seconds.
                        aoWriter.WriteElementString("Value", .GetValue.ToString("s", CultureInfo.InvariantCulture))
                    End With
                Case eDataType.DTDateTimeArray
                    With DirectCast(aoProperty, TGDateTimeArray)
                        aoWriter.WriteStartElement("Array")
                        For liIndex As Int32 = 0 To .UpperBound
                            ' Items use the same "s" pattern as the single DateTime case, so each
                            ' one reads back through the same ParseExact call.
                            aoWriter.WriteElementString("Item", .GetValue(liIndex).ToString("s", CultureInfo.InvariantCulture))
                        Next liIndex
                        aoWriter.WriteEndElement()
                    End With
                Case eDataType.DTDouble
                    With DirectCast(aoProperty, TGDouble)
                        ' NaN and the infinities are written as the invariant culture's symbols,
                        ' which Double.Parse with the invariant format info reads back.
                        aoWriter.WriteElementString("Value", .GetValue.ToString(csDoubleFormat, CultureInfo.InvariantCulture))
                    End With
                Case eDataType.DTDoubleArray
                    With DirectCast(aoProperty, TGDoubleArray)
                        aoWriter.WriteStartElement("Array")
                        For liIndex As Int32 = 0 To .UpperBound
                            aoWriter.WriteElementString("Item", .GetValue(liIndex).ToString(csDoubleFormat, CultureInfo.InvariantCulture))
                        Next liIndex
                        aoWriter.WriteEndElement()
                    End With
                Case eDataType.DTInt32, eDataType.DTInheritedInt32
                    With DirectCast(aoProperty, TGInt32)
                        aoWriter.WriteElementString("Value", .GetValue.ToString(CultureInfo.InvariantCulture))
                    End With
                Case eDataType.DTInt32Array
                    With DirectCast(aoProperty, TGInt32Array)
                        aoWriter.WriteStartElement("Array")
                        Dim loiValue As Integer
                        For liIndex As Int32 = 0 To .UpperBound
                            ' Each element is fetched into loiValue before formatting. The text is
                            ' the same invariant digits as in the scalar Int32 case.
                            loiValue = .GetValue(liIndex)
                            aoWriter.WriteElementString("Item", loiValue.ToString(CultureInfo.InvariantCulture))
                        Next liIndex
                        aoWriter.WriteEndElement()
                    End With
                Case eDataType.DTSingle
                    With DirectCast(aoProperty, TGSingle)
                        aoWriter.WriteElementString("Value", .GetValue.ToString(csSingleFormat, CultureInfo.InvariantCulture))
                    End With
                Case eDataType.DTSingleArray
                    With DirectCast(aoProperty, TGSingleArray)
                        aoWriter.WriteStartElement("Array")
                        For liIndex As Int32 = 0 To .UpperBound
                            aoWriter.WriteElementString("Item", .GetValue(liIndex).ToString(csSingleFormat, CultureInfo.InvariantCulture))
                        Next liIndex
                        aoWriter.WriteEndElement()
                    End With
                Case eDataType.DTString
                    With DirectCast(aoProperty, TGString)
                        ' WriteElementString escapes markup characters in the text, so any
                        ' string content stays well-formed XML.
                        aoWriter.WriteElementString("Value", .GetValue)
                    End With
                Case eDataType.DTStringArray
                    With DirectCast(aoProperty, TGStringArray)
                        aoWriter.WriteStartElement("Array")
                        For liIndex As Int32 = 0 To .UpperBound
                            ' Items are escaped the same way as the single string value, so markup
                            ' characters in any element survive the round trip.
                            aoWriter.WriteElementString("Item", .GetValue(liIndex))
                        Next liIndex
                        aoWriter.WriteEndElement()
                    End With
            End Select

            ' This closes the Property element for every non-mapped property, including one whose
            ' DataType matched no case.
            .WriteEndElement()
        End With
    End Sub

#End Region
#Region "  Friend Methods  "

    '----------------------------------------------------------------------------
    '   Methods
    '----------------------------------------------------------------------------
    Friend Shared Sub Write(ByVal aoProperties As IEnumerable(Of PropertyBase), ByVal aoNode As XmlNode)
        ' This overload updates an existing document in place rather than creating elements.
        ' Each property needs a Property node with a matching ID under aoNode, and the
        ' matching Value or Array child must already exist. Otherwise the lookup
        ' returns Nothing and the assignment throws.
        With aoNode
            ' The XPath is evaluated relative to aoNode, so each Property element must be a direct
            ' child of it. If several share an ID, the first in document order is the one updated.
            For Each loProperty As PropertyBase In aoProperties

                Dim loPropNode As XmlNode
                ' This variable is reused in the array cases for each new Item element before it
                ' is appended.
                Dim loPropElement As XmlElement

                'find existing Node based on IDS
                loPropNode = .SelectSingleNode("Property[@ID=" & loProperty.ID.ToString(CultureInfo.InvariantCulture) & "]")

                ' The unit goes to the Unit attribute, as in the XmlWriter overload, where the
                ' reader looks for it.
                If TypeOf loProperty Is INumericProperty Then
                    With DirectCast(loProperty, INumericProperty)
                        If .NumericInfo.HasUnits Then
                            ' XmlNode has no SetAttribute, so the found node is cast to
                            ' XmlElement; the cast holds because the XPath selects only elements.
                            ' An existing Unit value is overwritten, while a property without
                            ' units leaves any Unit attribute already present unchanged.
                            DirectCast(loPropNode, XmlElement).SetAttribute("Unit", CType(.NumericInfo.Unit.ID, Int32).ToString(CultureInfo.InvariantCulture))
                        End If
                    End With
                End If

                ' Only the Unit attribute and the Value or Array content are changed. The ID, Name
                ' and DataType attributes keep whatever the document already holds.
                Select Case loProperty.DataType
                    Case eDataType.DTBoolean
                        With DirectCast(loProperty, TGBoolean)
                            ' Setting InnerText replaces all children of the Value element with a
                            ' single text node, which is escaped when the document is saved.
                            loPropNode.SelectSingleNode("Value").InnerText = .GetValue.ToString(CultureInfo.InvariantCulture)
                        End With
                    Case eDataType.DTByte, eDataType.DTInheritedByte
                        With DirectCast(loProperty, TGByte)
                            loPropNode.SelectSingleNode("Value").InnerText = .GetValue.ToString(CultureInfo.InvariantCulture)
                        End With
                    Case eDataType.DTByteArray
                        With DirectCast(loProperty, TGByteArray)
                            Dim loArray As XmlNode
                            loArray = loPropNode.SelectSingleNode("Array")
                            ' RemoveAll clears both the child items and any attributes of the
                            ' Array element. The items are then rebuilt, so the stored count
                            ' always follows the property's current length.
                            loArray.RemoveAll()
                            For liIndex As Int32 = 0 To .UpperBound
                                ' New elements are created from the owner document of aoNode
                                ' because a node can only be appended within the document that
                                ' created it. This means aoNode must be a node inside a
                                ' document, since an XmlDocument itself has no OwnerDocument.
                                loPropElement = aoNode.OwnerDocument.CreateElement("Item")
                                ' NumberFormatInfo.InvariantInfo and CultureInfo.InvariantCulture
                                ' give the same digits, so the item text matches what the
                                ' XmlWriter overload writes for the same value.
                                loPropElement.InnerText = .GetValue(liIndex).ToString(NumberFormatInfo.InvariantInfo)
                                loArray.AppendChild(loPropElement)
                            Next liIndex
                            ' Clearing loArray drops only the local reference; the rebuilt Array
                            ' element stays in the document.
                            loArray = Nothing
                        End With
                    Case eDataType.DTColor
                        With DirectCast(loProperty, TGColor)
                            ' This is the same signed ARGB text as the XmlWriter overload writes,
                            ' and the reader reads it back with ValueAsInt.
                            loPropNode.SelectSingleNode("Value").InnerText = .GetValue.ToArgb.ToString(CultureInfo.InvariantCulture)
                        End With
                    Case eDataType.DTDateTime
                        With DirectCast(loProperty, TGDateTime)
                            Dim ldtValue As DateTime
                            ' Written as held, as in the XmlWriter overload: the "s" pattern
                            ' carries no zone, and the reader parses the text back unchanged.
                            ldtValue = .GetValue()
                            loPropNode.SelectSingleNode("Value").InnerText = ldtValue.ToString("s", CultureInfo.InvariantCulture)
                        End With
                    Case eDataType.DTDateTimeArray
                        With DirectCast(loProperty, TGDateTimeArray)
                            Dim loArray As XmlNode
                            loArray = loPropNode.SelectSingleNode("Array")
                            loArray.RemoveAll()
                            Dim ldtValue As DateTime
                            For liIndex As Int32 = 0 To .UpperBound
                                loPropElement = aoNode.OwnerDocument.CreateElement("Item")
                                ' Each item is written as held, like the single DateTime case.
                                ldtValue = .GetValue(liIndex)
                                loPropElement.InnerText = ldtValue.ToString("s", CultureInfo.InvariantCulture)
                                loArray.AppendChild(loPropElement)
                            Next liIndex
                            loArray = Nothing
                        End With
                    Case eDataType.DTDouble
                        With DirectCast(loProperty, TGDouble)
                            ' csDoubleFormat is shared with the XmlWriter overload, so both ways
                            ' of saving give identical text for a given value.
                            loPropNode.SelectSingleNode("Value").InnerText = .GetValue.ToString(csDoubleFormat, CultureInfo.InvariantCulture)
                        End With
                    Case eDataType.DTDoubleArray
                        With DirectCast(loProperty, TGDoubleArray)
                            Dim loArray As XmlNode
                            loArray = loPropNode.SelectSingleNode("Array")
                            loArray.RemoveAll()
                            For liIndex As Int32 = 0 To .UpperBound
                                loPropElement = aoNode.OwnerDocument.CreateElement("Item")
                                ' Items use the same format as the scalar Double case above.
                                loPropElement.InnerText = .GetValue(liIndex).ToString(csDoubleFormat, NumberFormatInfo.InvariantInfo)
                                loArray.AppendChild(loPropElement)
                            Next liIndex
                            loArray = Nothing
                        End With
                    Case eDataType.DTInt32, eDataType.DTInheritedInt32
                        With DirectCast(loProperty, TGInt32)
                            loPropNode.SelectSingleNode("Value").InnerText = .GetValue.ToString(CultureInfo.InvariantCulture)
                        End With
                    Case eDataType.DTInt32Array
                        With DirectCast(loProperty, TGInt32Array)
                            Dim loArray As XmlNode
                            loArray = loPropNode.SelectSingleNode("Array")
                            loArray.RemoveAll()
                            Dim loiValue As Integer
                            For liIndex As Int32 = 0 To .UpperBound
                                loPropElement = aoNode.OwnerDocument.CreateElement("Item")
                                loiValue = .GetValue(liIndex)
                                ' These are the same invariant digits as in the scalar Int32 case.
                                loPropElement.InnerText = loiValue.ToString(NumberFormatInfo.InvariantInfo)
                                loArray.AppendChild(loPropElement)
                            Next liIndex
                            loArray = Nothing
                        End With
                    Case eDataType.DTSingle
                        With DirectCast(loProperty, TGSingle)
                            loPropNode.SelectSingleNode("Value").InnerText = .GetValue.ToString(csSingleFormat, CultureInfo.InvariantCulture)
                        End With
                    Case eDataType.DTSingleArray
                        With DirectCast(loProperty, TGSingleArray)
                            Dim loArray As XmlNode
                            loArray = loPropNode.SelectSingleNode("Array")
                            ' For example, an array that shrinks from five values to two ends with
                            ' exactly two Item elements, because the old ones are removed first.
                            loArray.RemoveAll()
                            For liIndex As Int32 = 0 To .UpperBound
                                loPropElement = aoNode.OwnerDocument.CreateElement("Item")
                                loPropElement.InnerText = .GetValue(liIndex).ToString(csSingleFormat, NumberFormatInfo.InvariantInfo)
                                loArray.AppendChild(loPropElement)
                            Next liIndex
                            loArray = Nothing
                        End With
                    Case eDataType.DTString
                        With DirectCast(loProperty, TGString)
                            ' The string is stored as the element's text and escaped on save, like
                            ' the XmlWriter overload's WriteElementString.
                            loPropNode.SelectSingleNode("Value").InnerText = .GetValue
                        End With
                    Case eDataType.DTStringArray
                        With DirectCast(loProperty, TGStringArray)
                            Dim loArray As XmlNode
                            loArray = loPropNode.SelectSingleNode("Array")
                            loArray.RemoveAll()
                            For liIndex As Int32 = 0 To .UpperBound
                                loPropElement = aoNode.OwnerDocument.CreateElement("Item")
                                ' Each string becomes the text of its own Item element, and the
                                ' reader reads these back in document order.
                                loPropElement.InnerText = .GetValue(liIndex)
                                loArray.AppendChild(loPropElement)
                            Next liIndex
                            loArray = Nothing
                        End With
                End Select
            Next loProperty
        End With
    End Sub

#End Region
End Class
