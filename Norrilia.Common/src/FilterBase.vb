Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath

Imports LORDATIX

''' <summary>
''' Common base of the filters. It keeps the key, the property collection, validation and XML
''' save, load and copy.
''' </summary>
Public MustInherit Class FilterBase
   Inherits LORDATIX.ObservableObject
   Implements IFilter,
              IFilterValid,
              LORDATIX.Collections.IKey(Of String)

   ''' <exclude/>
   Protected ReadOnly Property Properties As LORDATIX.Properties.PropertyCollection

   ''' <exclude/>
   Public MustOverride ReadOnly Property Variable As FilterVariable

   ''' <summary>Other filters may use constraints from such filters
   ''' to constrain the fields of their data records.</summary>
   Public MustOverride ReadOnly Property IsApplicable As LORDATIX.Properties.TGBoolean

   ''' <summary>The filter is configured if enabled and valid.</summary>
   Public MustOverride ReadOnly Property IsConfigured As Boolean

   ''' <summary>True if the filter should be used for aggregations.</summary>
   Public MustOverride ReadOnly Property IsSelected As LORDATIX.Properties.TGBoolean

   ''' <summary>Filter name, which is optional.</summary>
   Public MustOverride ReadOnly Property Name As LORDATIX.Properties.TGString

   ''' <exclude/>
   Public Property Key As String Implements LORDATIX.Collections.IKey(Of String).Key
      Get
         Return msKey
      End Get
      Protected Set(value As String)
         msKey = value
      End Set
   End Property
   Private msKey As String

   ''' <exclude/>
   Public Property IsValid As Boolean Implements IFilterValid.IsValid
      Get
         Return mIsValid
      End Get
      Protected Set(value As Boolean)
         ' Listeners are notified only while events are allowed. Otherwise the field changes
         ' silently.
         If (mIsValid <> value) Then
            If (MyBase.AllowEvents) Then
               MyBase.Set(Of Boolean)(mIsValid, value, "IsValid")
               Return
            End If
            mIsValid = value
         End If
      End Set
   End Property
   Private mIsValid As Boolean

   ''' <exclude/>
   Friend MustOverride Function Copy(ByVal abUseNewKeys As Boolean) As FilterBase

   ''' <exclude/>
   Friend MustOverride Function Filter(
      ByVal aoView As MachineDataView,
      ByVal aoMatchedIndexes As LORDATIX.Collections.FixedList(Of Integer),
      ByVal aoFilterInputs As FilterInputs) As Boolean Implements IFilter.Filter

   Friend MustOverride Overloads Function Matches(ByVal aoComparison As FilterBase) As Boolean

   ''' <exclude/>
   Private Sub Properties_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
      ' Any property change except IsValid itself triggers a fresh validation.
      MyBase.RaisePropertyChanged(e.PropertyName)

      If (e.PropertyName <> NameOf(IsValid)) Then
         Me.Validate()
      End If
   End Sub

   ''' <exclude/>
   Friend Sub New()
      ' Every new filter gets a fresh key. Read or a derived constructor may replace it.
      Me.Key = Readers.ReaderUtils.CreateKey()
      Me._Properties = New LORDATIX.Properties.PropertyCollection()
      AddHandler Properties.PropertyChanged, AddressOf Me.Properties_PropertyChanged
   End Sub

   ''' <exclude/>
   Friend Overridable Sub Read(ByVal aoXML As XPathNavigator,
                               ByVal abReadKey As Boolean)

      If (abReadKey) Then
         ' The key comes only from a Key attribute. When the attribute is absent, the current
         ' key is kept.
         Dim loKey As XPathNavigator = aoXML.SelectSingleNode("@Key")
         If (loKey IsNot Nothing) Then
            Me.Key = loKey.Value
         End If
      End If

      LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.Properties, aoXML)

      ' After loading, IsValid is brought up to date without raising change notifications.
      MyBase.AllowEvents = False
      Me.Validate()
      MyBase.AllowEvents = True

   End Sub

   ''' <exclude/>
   Friend Overridable Sub Write(ByVal aoWriter As XmlWriter)
      aoWriter.WriteStartElement("Filter")
      aoWriter.WriteAttributeString("Version", "1")
      LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)
      aoWriter.WriteEndElement()
   End Sub

   ''' <exclude/>
   Protected MustOverride Sub Validate()

   ''' <exclude/>
   Friend Sub CopyTo(ByVal aoTarget As FilterBase, ByVal abUseNewKeys As Boolean)

      Dim loXMLWriterSettings As XmlWriterSettings
      Dim loDoc As XPathDocument
      Dim loNav As XPathNavigator

      loXMLWriterSettings = New XmlWriterSettings()
      loXMLWriterSettings.Encoding = System.Text.Encoding.Unicode
      ' Keeps the memory stream open when the writer is disposed, so it can be rewound and read
      ' back.
      loXMLWriterSettings.CloseOutput = False

      ' : Write this filter's structure and data to memory...
      Using loStream As New MemoryStream()
         Using loWriter As XmlWriter = XmlWriter.Create(loStream, loXMLWriterSettings)
            Me.Write(loWriter)
         End Using
         ' Rewinds to the start so the reader sees the whole written filter.
         loStream.Position = 0

         ' : ...Read it back into a document...
         Using loReader As XmlReader = XmlReader.Create(loStream)
            loDoc = New XPathDocument(loReader)
         End Using
      End Using

      ' : ...Position the navigator at the start of the filter's data, and keep the key if specified.
      loNav = loDoc.CreateNavigator()
      ' Moves from the document root to the written element, which is the context Read expects
      ' for its attribute and property lookups.
      loNav.MoveToFirstChild()
      ' When new keys are not wanted, the target takes this filter's key instead of keeping its
      ' own.
      aoTarget.Read(loNav, Not abUseNewKeys)
      If (Not abUseNewKeys) Then
         aoTarget.Key = Me.Key
      End If

   End Sub

   ''' <exclude/>
   Friend Overridable Sub SetUnits(aoUnits As UnitInformation)

      ' aoUnits must not be Nothing.
      Properties.SetUnitSystem(aoUnits.UsingMetric)

   End Sub

End Class
