' A keyed, named filter override that bundles a property collection (Name and GeneratorID) with a
' DataFilter, plus a collection type that relays their change events. A change to the Name
' property raises NameChanged, while any other property change or a DataFilter change raises
' Changed with the override's key. Write and Read round-trip the key, properties and DataFilter as
' a FilterOverride element, and Copy reuses that round trip to clone. OverrideFilterCollection
' subscribes to each item's events on insert and unsubscribes on removal, exposing them as
' ItemChanged and ItemNameChanged.
Imports LORDATIX.Properties

Public NotInheritable Class OverrideFilter
	Implements LORDATIX.Collections.IKey(Of String)

#Region "Nested Enums"

	Private Enum eProperty As Integer
		''' <summary>
		''' [None] takes 0 and Name is set to 1 explicitly, so GeneratorID follows as 2.
		''' </summary>
		[None]
		Name = 1
		GeneratorID
	End Enum

#End Region

#Region "Nested Delegates"

	Public Delegate Sub ChangedEventHandler(ByVal asKey As String)
	Public Delegate Sub NameChangedEventHandler()

#End Region

#Region "Events"

	Public Event Changed As ChangedEventHandler
	Public Event NameChanged As NameChangedEventHandler

#End Region

#Region "Event Handlers"

	Private Sub moProperties_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		' Compares the changed property's name with the Name property's own name, so a rename is
		' reported apart from other edits.
		If e.PropertyName = Name.Name Then
			RaiseEvent NameChanged()
		Else
			RaiseEvent Changed(Key)
		End If
	End Sub

	Private Sub moDataFilter_Changed(ByVal asKey As String)
		RaiseEvent Changed(Key)
	End Sub

#End Region

#Region "Constructor"

	Public Sub New()
		' Every instance gets a fresh key, which the key-taking constructor replaces only when it
		' is given a non-empty key.
		Key = Readers.ReaderUtils.CreateKey()

		Properties.Add(eProperty.Name, eProperty.Name.ToString(), eDataType.String)
		Properties.Add(eProperty.GeneratorID, eProperty.GeneratorID.ToString(), eDataType.String)

		AddHandler Properties.PropertyChanged, AddressOf moProperties_PropertyChanged
		AddHandler DataFilter.Changed, AddressOf moDataFilter_Changed
	End Sub

	Friend Sub New(ByVal asKey As String)
		Me.New()

		If Not String.IsNullOrEmpty(asKey) Then
			Key = asKey
		End If
	End Sub

#End Region

#Region "Public Properties"

	Public ReadOnly Property Name() As TGString
		Get
			Return Properties(eProperty.Name)
		End Get
	End Property

	Public ReadOnly Property DataFilter() As DataFilter = New DataFilter()

	Public ReadOnly Property GeneratorID() As TGString
		Get
			Return Properties.ItemAsString(eProperty.GeneratorID)
		End Get
	End Property

#End Region

#Region "Private Properties"

	Private ReadOnly Property Properties() As PropertyCollection = New PropertyCollection()

#End Region

#Region "Private Member Variables"

	Private msKey As String

#End Region

#Region "Friend Methods"

	Friend Sub Read(ByVal aoXML As System.Xml.XPath.XPathNavigator, ByVal abReadKey As Boolean)
		If aoXML IsNot Nothing Then
			If abReadKey Then
				' When abReadKey is True, the element must carry a Key attribute, because .Value
				' is read from the node without a Nothing check.
				Key = aoXML.SelectSingleNode("@Key").Value
			End If

			PropertiesXmlReader.LoadData(Properties, aoXML)
			DataFilter.Read(aoXML.SelectSingleNode("DataFilter"), True, False)
		End If
	End Sub

	Friend Sub Write(ByVal aoWriter As System.Xml.XmlWriter)
		aoWriter.WriteStartElement("FilterOverride")
		aoWriter.WriteAttributeString("Version", "1")
		aoWriter.WriteAttributeString("Key", Key)

		PropertiesXmlWriter.Write(Properties, aoWriter)
		DataFilter.Write(aoWriter)

		aoWriter.WriteEndElement()
	End Sub

#End Region

#Region "Public Methods"

	Public Function Copy(ByVal asKey As String) As OverrideFilter
		Dim loSettings As New System.Xml.XmlWriterSettings()
		loSettings.Encoding = System.Text.Encoding.Unicode
		' Keeping the output open lets the memory stream be rewound and read after the writer is
		' disposed.
		loSettings.CloseOutput = False

		Dim loDoc As System.Xml.XPath.XPathDocument
		Using loMemoryStream As New System.IO.MemoryStream()
			Using loWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(loMemoryStream, loSettings)
				Write(loWriter)
			End Using
			loMemoryStream.Position = 0

			Using loReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(loMemoryStream)
				loDoc = New System.Xml.XPath.XPathDocument(loReader)
			End Using
		End Using

		Dim loNavi As System.Xml.XPath.XPathNavigator = loDoc.CreateNavigator()
		' Moves from the document root to the FilterOverride element that Write produced, which
		' Read uses as its context.
		loNavi.MoveToFirstChild()

		Dim loFilter As New OverrideFilter(asKey)
		' Reading without the key keeps the key given to the constructor. Clearing GeneratorID
		' detaches the copy from whichever generator owned the source.
		loFilter.Read(loNavi, False)
		loFilter.GeneratorID.SetValue(String.Empty)

		Return loFilter
	End Function

	''' <summary>
	''' Only the DataFilters are compared; Name, GeneratorID and Key play no part in a match.
	''' </summary>
	Friend Function Matches(ByVal aoComparison As OverrideFilter) As Boolean
		If aoComparison Is Nothing Then
			Return False
		End If

		If Not DataFilter.Matches(aoComparison.DataFilter) Then
			Return False
		End If

		Return True
	End Function

#End Region

#Region "IKey Implementation"

	Public Property Key As String Implements LORDATIX.Collections.IKey(Of String).Key
		Get
			Return msKey
		End Get
		Private Set(ByVal value As String)
			msKey = value
		End Set
	End Property

#End Region

End Class


Public NotInheritable Class OverrideFilterCollection
	Inherits LORDATIX.Collections.ObservableKeyedCollection(Of String, OverrideFilter)

#Region "Nested Delegates"

	Public Delegate Sub ItemChangedEventHandler(ByVal asKey As String)
	Public Delegate Sub ItemNameChangedEventHandler()

#End Region

#Region "Events"

	Public Event ItemChanged As ItemChangedEventHandler
	Public Event ItemNameChanged As ItemNameChangedEventHandler

#End Region

#Region "Event Handlers"

	Private Sub Item_Changed(ByVal asKey As String)
		RaiseEvent ItemChanged(asKey)
	End Sub

	Private Sub Item_NameChanged()
		RaiseEvent ItemNameChanged()
	End Sub

#End Region

#Region "Constructor"

	Public Sub New()
	End Sub

#End Region

#Region "Public Methods"

	Public Function ContainsName(ByVal asName As String) As Boolean
		' Names are compared case-insensitively, so "Main" and "MAIN" count as the same name.
		Return Me.Any(Function(item) String.Equals(item.Name.GetValue(), asName, StringComparison.OrdinalIgnoreCase))
	End Function

#End Region

#Region "Private(Friend) Properties"

	''' <summary>
	''' Returns the first item whose name matches case-insensitively, or Nothing when no item
	''' matches.
	''' </summary>
	Friend Default ReadOnly Property ItemByName(ByVal asName As String) As OverrideFilter
		Get
			For Each item As OverrideFilter In Me
				If String.Equals(item.Name.GetValue(), asName, StringComparison.OrdinalIgnoreCase) Then
					Return item
				End If
			Next

			Return Nothing
		End Get
	End Property

#End Region

#Region "Overridden Methods"

	Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As OverrideFilter)
		If item Is Nothing Then
			Throw New ArgumentNullException("item")
		End If

		AddHandler item.Changed, AddressOf Item_Changed
		AddHandler item.NameChanged, AddressOf Item_NameChanged

		' Base notifications are suppressed during the insert, and a single Add notification is
		' raised afterwards. If the insert throws, the handlers are detached and the exception is
		' rethrown; Finally restores notifications in both cases.
		AllowNotifications = False
		Try
			MyBase.InsertItem(index, item)
		Catch
			RemoveHandler item.Changed, AddressOf Item_Changed
			RemoveHandler item.NameChanged, AddressOf Item_NameChanged
			Throw
		Finally
			AllowNotifications = True
		End Try

		MyBase.OnCollectionChanged(New System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Add, item))
	End Sub

	Protected Overrides Sub RemoveItem(ByVal index As Integer)
		' Handlers are detached before the base removal, while the item can still be reached by
		' its index.
		RemoveHandler Me.Item(index).Changed, AddressOf Item_Changed
		RemoveHandler Me.Item(index).NameChanged, AddressOf Item_NameChanged

		MyBase.RemoveItem(index)
	End Sub

#End Region

End Class
