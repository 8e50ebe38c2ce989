' Provides the shared base for filter group generators: a key, a display name and a property
' collection that subclasses fill. Write emits a FilterGroupGenerator element whose ID and Name
' attributes surround the serialized properties, while Read restores only the properties and
' leaves Key and Name to derived classes. Subclasses build a FilterGroupNameInfo either from a
' FilterGroup or from an XML navigator through the two CreateSettings overloads.
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports System.Xml.Serialization

''' <summary>
''' Class to handle common elements to each filter generator
''' </summary>
''' <remarks></remarks>
Public MustInherit Class FilterNameTemplate
Implements IKey(Of String)

    ''' <summary>
    ''' The collection lives as long as the object; CopyTo reaches another instance's collection
    ''' through the protected Properties accessor.
    ''' </summary>
    Private ReadOnly _Properties As New PropertyCollection

    Private msID As String
    Private msName As String

    Friend MustOverride Function CreateSettings(ByVal aoGroup As FilterGroup) As FilterGroupNameInfo
    Friend MustOverride Function CreateSettings(ByVal aoNavigator As XPathNavigator) As FilterGroupNameInfo

    Protected ReadOnly Property Properties As PropertyCollection
        Get
            Return _Properties
        End Get
    End Property


    Public Property Key As String Implements IKey(Of String).Key
        Get
            Return msID
        End Get
        Protected Set(ByVal value As String)
            msID = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return msName
        End Get
        Protected Set(ByVal value As String)
            msName = value
        End Set
    End Property

    Protected Sub New()
    End Sub

    Friend Overridable Sub Read(ByVal aoNavigator As XPathNavigator)
        PropertiesXmlReader.LoadData(Properties, aoNavigator)
    End Sub

    Friend Overridable Sub Write(ByVal aoWriter As XmlWriter)
        aoWriter.WriteStartElement("FilterGroupGenerator")
        aoWriter.WriteAttributeString("ID", Key)
        aoWriter.WriteAttributeString("Name", Name)
        PropertiesXmlWriter.Write(Properties, aoWriter)
        aoWriter.WriteEndElement()
    End Sub

    Public Overridable Sub CopyTo(ByVal aoTarget As FilterNameTemplate)
        If aoTarget Is Nothing Then Throw New ArgumentNullException("aoTarget")
        ' Only property items are copied, so the target keeps its own Key and Name.
        Properties.CopyItems(aoTarget.Properties)
    End Sub

    Public Overridable Sub GroupRemoved(ByVal aoLibrary As FilterLibrary, ByVal aoGroup As FilterGroup)
        If aoLibrary Is Nothing Then Throw New ArgumentNullException("aoLibrary")
        ' The base behaviour only removes the group from the library's Groups collection;
        ' overrides may do more.
        aoLibrary.Groups.Remove(aoGroup)
    End Sub

End Class
