' Holds a named filter list (a name plus three string arrays for routes, materials and centerline
' offsets) in a typed property collection, identified by a GUID key. Changes in that collection
' are re-raised as this object's PropertyChanged event, with the list itself as sender. WriteXml
' and ReadXml form a matched pair: WriteXml emits a Key attribute followed by Name, Routes,
' Materials and CenterlineOffsets child elements, and ReadXml walks that same layout back in.
' DeepCopy runs this pair through an in-memory stream to build a new list with a fresh key.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports Norrilia.Languages

''' <summary>
''' Class to handle read and write of FilterNameList
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class FilterNameList
Implements IKey(Of String), ITypedNotifyPropertyChanged(Of FilterNameList), IXmlSerializable

    ''' <summary>
    ''' Each value is both the key into the property collection and, through ToString, the stored
    ''' property name; None is never registered.
    ''' </summary>
    Private Enum PropertyID
        None = 0
        Name = 1
        Routes = 2
        Materials = 3
        CenterlineOffsets = 4
    End Enum

    Public Event PropertyChanged As GenericEventHandler(Of FilterNameList, PropertyChangedEventArgs) Implements ITypedNotifyPropertyChanged(Of FilterNameList).PropertyChanged

    Private mKey As String
    Public Property Key As String Implements IKey(Of String).Key
        Get
            Return mKey
        End Get
        Private Set(ByVal value As String)
            mKey = value
        End Set
    End Property

    ''' <summary>
    ''' Set once in the constructor through its backing field, and every public property reads
    ''' through it, so the collection must exist before any of them is touched.
    ''' </summary>
    Private ReadOnly Property Properties As PropertyCollection

    Public ReadOnly Property Name As TGString
        Get
            Return Properties.ItemAsString(PropertyID.Name)
        End Get
    End Property

    Public ReadOnly Property Routes As TGStringArray
        Get
            Return Properties.ItemAsStringArray(PropertyID.Routes)
        End Get
    End Property

    Public ReadOnly Property Materials As TGStringArray
        Get
            Return Properties.ItemAsStringArray(PropertyID.Materials)
        End Get
    End Property

    Public ReadOnly Property CenterlineOffsets As TGStringArray
        Get
            Return Properties.ItemAsStringArray(PropertyID.CenterlineOffsets)
        End Get
    End Property


    Public Sub New()
        ' Each new list gets a unique key in hyphenated GUID form; ReadXml may later overwrite it
        ' with a stored key.
        Key = Guid.NewGuid.ToString("D", CultureInfo.InvariantCulture)
        _Properties = New PropertyCollection
        Properties.Add(PropertyID.Name, PropertyID.Name.ToString, eDataType.String)
        Properties.Add(PropertyID.Routes, PropertyID.Routes.ToString, eDataType.StringArray)
        Properties.Add(PropertyID.Materials, PropertyID.Materials.ToString, eDataType.StringArray)
        Properties.Add(PropertyID.CenterlineOffsets, PropertyID.CenterlineOffsets.ToString, eDataType.StringArray)
        AddHandler Properties.PropertyChanged, AddressOf Properties_PropertyChanged
    End Sub

    Private Sub Properties_PropertyChanged(ByVal sender As PropertyBase, ByVal e As PropertyChangedEventArgs)
        ' Passes the collection's event arguments on unchanged but replaces the sender with this
        ' list, so subscribers see the owning list rather than the inner property.
        RaiseEvent PropertyChanged(Me, e)
    End Sub


    Public Function DeepCopy(ByVal aoTemplate As FilterNameList) As FilterNameList
        If aoTemplate Is Nothing Then Throw New ArgumentNullException("aoTemplate")

        Dim loList As FilterNameList = Nothing
        ' CloseOutput is False so that disposing the writer leaves the MemoryStream open; it is
        ' rewound and read back below.
        Dim loSettings As New XmlWriterSettings()
        loSettings.Encoding = System.Text.Encoding.Unicode
        loSettings.CloseOutput = False

        Using loStream As New MemoryStream
            Using loWriter As XmlWriter = XmlWriter.Create(loStream, loSettings)
                ' WriteXml writes only the attribute and child content, so the caller has to
                ' supply the enclosing element, as IXmlSerializable expects.
                loWriter.WriteStartElement("FilterNameList")
                Me.WriteXml(loWriter)
                loWriter.WriteEndElement()
            End Using

            loStream.Position = 0

            Using loReader As XmlReader = XmlReader.Create(loStream)
                ' Places the reader on the root FilterNameList element, which ReadXml needs as its
                ' current node.
                loReader.MoveToContent()
                loList = New FilterNameList
                loList.ReadXml(loReader)
                ' ReadXml copied the serialized Key, so a new GUID keeps the copy distinct from
                ' the instance it came from.
                loList.Key = Guid.NewGuid.ToString("D", CultureInfo.InvariantCulture)
                ' The name comes from aoTemplate, not from the serialized data; a template named
                ' "Main" yields "Main - " followed by Strings.Copy.
                loList.Name.SetValue(aoTemplate.Name.GetValue & " - " & Strings.Copy)
            End Using
        End Using

        Return loList
    End Function

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Dim loStrings As New List(Of String)
        Dim loName As String

        If reader Is Nothing Then Throw New ArgumentNullException("reader")

        ' The subtree reader is confined to the current element, so the loop cannot run past this
        ' list's end tag; disposing it leaves the outer reader on that end tag.
        Using loReader As XmlReader = reader.ReadSubtree()
            loReader.Read()
            loReader.MoveToAttribute("Key")
            Key = loReader.Value
            ' From the Key attribute, Read advances to the first child node.
            loReader.Read()

            Do
                loName = loReader.Name

                Select Case loName
                    Case "Name"
                        Name.SetValue(loReader.ReadElementContentAsString)
                    Case "Routes"
                        loStrings.Clear()
                        ' Each array is read the same way: step inside, collect consecutive Item
                        ' elements, then Read once more to step past the closing tag. For an empty
                        ' <Routes></Routes>, IsStartElement stops at the end tag and the array is
                        ' set empty.
                        loReader.Read()

                        While loReader.IsStartElement("Item")
                            loStrings.Add(loReader.ReadElementContentAsString)
                        End While

                        loReader.Read()
                        ' ToArray hands over a separate array, so clearing loStrings for the next
                        ' element does not affect the value stored here.
                        Routes.SetValues(loStrings.ToArray)
                    Case "Materials"
                        loStrings.Clear()
                        loReader.Read()

                        While loReader.IsStartElement("Item")
                            loStrings.Add(loReader.ReadElementContentAsString)
                        End While

                        loReader.Read()
                        Materials.SetValues(loStrings.ToArray)
                    Case "CenterlineOffsets"
                        loStrings.Clear()
                        loReader.Read()

                        While loReader.IsStartElement("Item")
                            loStrings.Add(loReader.ReadElementContentAsString)
                        End While

                        loReader.Read()
                        CenterlineOffsets.SetValues(loStrings.ToArray)
                    Case Else
                        ' Whitespace, end tags and unrecognised nodes are stepped over one node at
                        ' a time, and Read returns False once the subtree is exhausted, which ends
                        ' the loop.
                        If Not loReader.Read() Then Exit Do
                End Select
            Loop
        End Using

        ' Consumes this list's closing tag on the outer reader, so the caller continues at the
        ' next sibling.
        reader.ReadEndElement()
    End Sub

    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        If writer Is Nothing Then Throw New ArgumentNullException("writer")

        ' The attribute has to be written before any child element, because attributes belong to
        ' the start tag that is still open.
        writer.WriteAttributeString("Key", Key)
        writer.WriteElementString("Name", Name.GetValue)

        writer.WriteStartElement("Routes")

        For Each s As String In Routes
            writer.WriteElementString("Item", s)
        Next

        ' Forces an explicit closing tag even when the array is empty. ReadXml's step-in and
        ' step-out Read calls depend on this: with a self-closing tag the second Read would move
        ' into the following element.
        writer.WriteFullEndElement()

        writer.WriteStartElement("Materials")
        For Each s As String In Materials
            writer.WriteElementString("Item", s)
        Next

        writer.WriteFullEndElement()

        writer.WriteStartElement("CenterlineOffsets")
        For Each s As String In CenterlineOffsets
            writer.WriteElementString("Item", s)
        Next

        writer.WriteFullEndElement()
    End Sub

End Class
