Imports System.Xml.XPath
Imports System.Xml
Imports LORDATIX.Properties
Imports Norrilia.Languages
Imports Norrilia.Readers

''' <summary>
''' Named default filter sets, one FilterCollection per machine category, identified by Key.
''' </summary>
Public NotInheritable Class FilterDefaults

#Region " Base Properties "
#Region " Keys "
	Private mKey As String
	Public Property Key() As String
		Get
			Return Me.mKey
		End Get
		Private Set(aID As String)
			Me.mKey = aID
		End Set
	End Property
#End Region ' Keys

#Region " Properties "
	Private ReadOnly _Properties As LORDATIX.Properties.PropertyCollection
	Private ReadOnly Property Properties() As LORDATIX.Properties.PropertyCollection
		Get
			Return Me._Properties
		End Get
	End Property

	Private Enum eProperty
		Name = 1
		Comments = 2
	End Enum

	Public ReadOnly Property Name() As TGString
		Get
			Return Me.Properties.ItemAsString(eProperty.Name)
		End Get
	End Property

	Public ReadOnly Property Comments() As TGString
		Get
			Return Me.Properties.ItemAsString(eProperty.Comments)
		End Get
	End Property

#End Region ' Properties
#End Region ' Base Properties

#Region " Filters "
	Private ReadOnly _Filters As Dictionary(Of eMachineCategory, FilterCollection)
	Public ReadOnly Property Filters() As Dictionary(Of eMachineCategory, FilterCollection)
		Get
			Return Me._Filters
		End Get
	End Property

#End Region ' Filters

	Public Sub New()
		Me.Key = ReaderUtils.CreateKey
		Me._Properties = New LORDATIX.Properties.PropertyCollection

		Me.Properties.Add(eProperty.Name, "Name", eDataType.String)
		Me.Properties.Add(eProperty.Comments, "Comments", eDataType.String)
		AddHandler Me.Properties.PropertyChanged, AddressOf PropertyChangedHandler

		Me._Filters = New Dictionary(Of eMachineCategory, FilterCollection)
	End Sub

	Private Sub PropertyChangedHandler(ByVal sender As LORDATIX.Properties.PropertyBase, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
	End Sub

	''' <summary>
	''' With abUseNewKeys False the copy keeps this Key; otherwise it keeps the new key made by
	''' its constructor. Name and every category's filters are copied, each filter through its
	''' own Copy.
	''' </summary>
	Public Function Copy(ByVal abUseNewKeys As Boolean) As FilterDefaults
		Dim loCopy As New FilterDefaults

		If abUseNewKeys = False Then
			loCopy.Key = Me.Key
		End If

		loCopy.Name.SetValue(Me.Name.GetValue())

		For Each loEntry As KeyValuePair(Of eMachineCategory, FilterCollection) In Me.Filters
			Dim loFiltersCopy As New FilterCollection
			For Each loFilter As FilterBase In loEntry.Value
				Dim loNewFilter As FilterBase = loFilter.Copy(False)
				loFiltersCopy.Add(loNewFilter)
			Next
			loCopy.Filters.Add(loEntry.Key, loFiltersCopy)
		Next

		Return loCopy
	End Function

	''' <summary>
	''' Returns False and logs on any failure, such as a missing Key attribute. Categories read
	''' before the failure stay in Filters.
	''' </summary>
	Public Function Read(ByVal aoXML As XPathNavigator) As Boolean
		Try
			Me.Key = aoXML.SelectSingleNode("@Key").Value

			PropertiesXmlReader.LoadData(Me.Properties, aoXML.SelectSingleNode("Properties"))

			Dim loFiltersCollection As FilterCollection = Nothing
			Dim loIterator As XPathNodeIterator = aoXML.Select("Filters")

			While loIterator.MoveNext = True
				Dim loNode As XPathNavigator = loIterator.Current.Clone()
				' The category is stored as its numeric value, matching the "d" format used in
				' Write.
				Dim loCategory As eMachineCategory = DirectCast(loNode.SelectSingleNode("@Key").ValueAsInt, eMachineCategory)

				' Several Filters elements with the same category are merged into one
				' collection.
				If Me.Filters.TryGetValue(loCategory, loFiltersCollection) = False Then
					loFiltersCollection = New FilterCollection
					Me.Filters.Add(loCategory, loFiltersCollection)
				End If

				loFiltersCollection.Read(loNode)
			End While

			Return True

		Catch ex As Exception
			Instrumentation.AddException(Of FilterDefaults)(ex)
			Return False
		End Try
	End Function

	Public Sub Write(ByVal aoWriter As XmlWriter)

		aoWriter.WriteStartElement("FilterDefaults")
		aoWriter.WriteAttributeString("Version", "1")
		aoWriter.WriteAttributeString("Key", Me.Key)

		aoWriter.WriteStartElement("Properties")
		LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)
		aoWriter.WriteEndElement()

		For Each loEntry As KeyValuePair(Of eMachineCategory, FilterCollection) In Me.Filters
			aoWriter.WriteStartElement("Filters")
			' Write the number, not the enum name, so that ValueAsInt in Read can parse it
			' back.
			aoWriter.WriteAttributeString("Key", loEntry.Key.ToString("d"))

			For Each loFilter As FilterBase In loEntry.Value
				loFilter.Write(aoWriter)
			Next

			aoWriter.WriteEndElement()
		Next

		aoWriter.WriteEndElement()
	End Sub

	''' <summary>
	''' Categories without an entry in MachineUnits keep their current units.
	''' </summary>
	Public Sub SetUnits(ByVal aoUnits As UnitManager)
		Dim loUnits As UnitInformation = Nothing

		For Each loEntry As KeyValuePair(Of eMachineCategory, FilterCollection) In Me.Filters
			If aoUnits.MachineUnits.TryGetValue(loEntry.Key, loUnits) = True Then
				For Each loFilter As FilterBase In loEntry.Value
					loFilter.SetUnits(loUnits)
				Next
			End If
		Next
	End Sub

End Class
