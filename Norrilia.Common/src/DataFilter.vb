' Holds one named filter as an ordered list of FilterBase parameters, each identified by its
' Variable value, with Name and GeneratorID kept in a PropertyCollection. A parameter edit or a
' non-name property edit surfaces as Changed with the filter's Key, while a Name edit surfaces as
' NameChanged. Lookups scan the list and return the first parameter whose Variable matches. Read
' refreshes only parameters that were already added, then normalises the roller direction and
' compaction mode selections and may reload Speed. Write produces the element layout Read
' navigates, and Copy round-trips through both in memory.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Properties
Imports Norrilia.Readers

Public NotInheritable Class DataFilter
	Implements Generic.IEnumerable(Of FilterBase)
	Implements LORDATIX.Collections.IKey(Of String)

#Region " Events "

	''' <summary>
	''' Raised with this filter's Key when a parameter or any property other than Name changes.
	''' </summary>
	Friend Event Changed(ByVal asKey As String)

	''' <summary>
	''' Raised instead of Changed when Name changes.
	''' </summary>
	Friend Event NameChanged()

#End Region

#Region " Private Types "

	''' <summary>
	''' IDs under which Name and GeneratorID are registered in the property collection and read back
	''' from it.
	''' </summary>
	Private Enum eProperty

		None = 0
		Name = 1
		GeneratorID = 2

	End Enum

#End Region

#Region " Fields "

	Private _Items As Collection(Of FilterBase)
	Private _Properties As PropertyCollection
	Private msKey As String
	''' <summary>
	''' Chooses which Parameters node Read loads into the Speed parameter.
	''' </summary>
	Private _IsThermal As Boolean

#End Region

#Region " Constructor "

	''' <summary>
	''' Starts with a key from ReaderUtils.CreateKey, the two text properties and an empty parameter
	''' list; the change handler is attached once, after both properties are registered.
	''' </summary>
	Public Sub New()
		Me.Key = ReaderUtils.CreateKey()
		Me._Properties = New PropertyCollection()
		Me.Properties.Add(eProperty.Name, "Name", eDataType.Text)
		Me.Properties.Add(eProperty.GeneratorID, "GeneratorID", eDataType.Text)
		AddHandler Me.Properties.PropertyChanged, New LORDATIX.GenericEventHandler(Of PropertyBase, PropertyChangedEventArgs)(AddressOf Properties_PropertyChanged)
		Me._Items = New Collection(Of FilterBase)()
	End Sub

	Public Sub New(ByVal asKey As String)
		Me.New()

		' A null or empty key keeps the generated one, so the filter is never left keyless.
		If Not String.IsNullOrEmpty(asKey) Then
			Me.Key = asKey
		End If

	End Sub

#End Region

#Region " Event Handlers "

	Private Sub Properties_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

		' Compares against the Name property's own Name, so only a Name edit takes the NameChanged
		' path; every other property change raises Changed.
		If e.PropertyName = Me.Name.Name Then
			RaiseEvent NameChanged()
		Else
			RaiseEvent Changed(Me.Key)
		End If

	End Sub

	''' <summary>
	''' Hooked to each parameter by Add, so any parameter edit is reported as a change of this
	''' filter.
	''' </summary>
	Private Sub Item_Changed(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
		RaiseEvent Changed(Me.Key)
	End Sub

#End Region

#Region " Properties "

	Private ReadOnly Property Items As Collection(Of FilterBase)
		Get
			Return _Items
		End Get
	End Property

	Private ReadOnly Property Properties As PropertyCollection
		Get
			Return _Properties
		End Get
	End Property

	Public Property Key As String Implements LORDATIX.Collections.IKey(Of String).Key
		Get
			Return msKey
		End Get
		Private Set(ByVal value As String)
			msKey = value
		End Set
	End Property

	Public ReadOnly Property Name As TGString
		Get
			Return Me.Properties.ItemAsString(eProperty.Name)
		End Get
	End Property

	Public ReadOnly Property GeneratorID As TGString
		Get
			Return Me.Properties.ItemAsString(eProperty.GeneratorID)
		End Get
	End Property

	Private ReadOnly Property IsThermal As Boolean
		Get
			Return _IsThermal
		End Get
	End Property

	''' <summary>
	''' Builds a new snapshot on every call, holding only parameters whose IsApplicable is True, in
	''' list order.
	''' </summary>
	Public ReadOnly Property ApplicableItems As Generic.IEnumerable(Of FilterBase)
		Get
			Dim loItems As New Collection(Of FilterBase)()

			For Each loItem As FilterBase In Me
				If loItem.IsApplicable.GetValue() Then
					loItems.Add(loItem)
				End If
			Next

			Return loItems
		End Get
	End Property

	''' <summary>
	''' Default indexer. Returns the first parameter whose Variable equals aiKey, or Nothing when
	''' none does; if that parameter is not a FilterParameterByte, the DirectCast throws
	''' InvalidCastException rather than returning Nothing.
	''' </summary>
	Default Public ReadOnly Property ItemAsByte(ByVal aiKey As eFilterVariable) As FilterParameterByte
		Get

			For Each Item As FilterBase In Me.Items
				If Item.Variable.GetValue() = aiKey Then
					Return DirectCast(Item, FilterParameterByte)
				End If
			Next

			Return Nothing

		End Get
	End Property

	''' <summary>
	''' Same first-match scan as the Byte indexer, cast to FilterParameterInt32.
	''' </summary>
	Public ReadOnly Property ItemAsInt32(ByVal aiKey As eFilterVariable) As FilterParameterInt32
		Get

			For Each Item As FilterBase In Me.Items
				If Item.Variable.GetValue() = aiKey Then
					Return DirectCast(Item, FilterParameterInt32)
				End If
			Next

			Return Nothing

		End Get
	End Property

	Public ReadOnly Property ItemAsSingle(ByVal aiKey As eFilterVariable) As FilterParameterSingle
		Get

			For Each Item As FilterBase In Me.Items
				If Item.Variable.GetValue() = aiKey Then
					Return DirectCast(Item, FilterParameterSingle)
				End If
			Next

			Return Nothing

		End Get
	End Property

	''' <summary>
	''' Untyped lookup used by Matches, so a parameter of any subtype can be compared.
	''' </summary>
	Public ReadOnly Property Parameter(ByVal aiKey As eFilterVariable) As FilterBase
		Get

			For Each Item As FilterBase In Me.Items
				If Item.Variable.GetValue() = aiKey Then
					Return Item
				End If
			Next

			Return Nothing

		End Get
	End Property

	Public ReadOnly Property Length As Integer
		Get
			Return Me.Items.Count
		End Get
	End Property

#End Region

#Region " Methods "

	''' <summary>
	''' Stamps aiKey into the parameter's Variable before storing it, so lookups by aiKey find it.
	''' Duplicate variables are not rejected; lookups then return the earlier one.
	''' </summary>
	Public Overloads Sub Add(ByVal aiKey As eFilterVariable, ByVal aoItem As FilterBase)

		If aoItem Is Nothing Then _
		Throw New ArgumentNullException(NameOf(aoItem))

		aoItem.Variable.SetValue(CInt(aiKey))
		AddHandler aoItem.PropertyChanged, AddressOf Item_Changed
		Me.Items.Add(aoItem)

	End Sub

	''' <summary>
	''' Keeps whatever Variable the parameter already holds.
	''' </summary>
	Public Overloads Sub Add(ByVal aoItem As FilterBase)

		If aoItem Is Nothing Then _
		Throw New ArgumentNullException(NameOf(aoItem))

		AddHandler aoItem.PropertyChanged, AddressOf Item_Changed
		Me.Items.Add(aoItem)

	End Sub

	''' <summary>
	''' Removes the first equal parameter if present; Collection.Remove ignores one that is absent.
	''' </summary>
	Friend Sub Remove(ByVal aoFilter As FilterBase)
		Me.Items.Remove(aoFilter)
	End Sub

	Public Function GetEnumerator() As Generic.IEnumerator(Of FilterBase) Implements Generic.IEnumerable(Of FilterBase).GetEnumerator
		Return Me.Items.GetEnumerator()
	End Function

	Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Return Me.Items.GetEnumerator()
	End Function

	''' <summary>
	''' Updates this filter from a DataFilter element and does nothing for a null navigator.
	''' abReadKey also decides whether each parameter reads its own key, and abReadRecounter enables
	''' the PassRecounter section.
	''' </summary>
	Friend Sub Read(ByVal aoNavigator As XPathNavigator, ByVal abReadKey As Boolean, ByVal abReadRecounter As Boolean)
		Dim lsPath As String
		Dim loXml As XPathNavigator
		Dim loByte As FilterParameterByte
		Dim loInt32 As FilterParameterInt32
		Dim loSingle As FilterParameterSingle
		Dim loValues As Collection(Of Byte)

		If aoNavigator IsNot Nothing Then
			loValues = New Collection(Of Byte)()

			If abReadKey Then
				Dim loKeyNode As XPathNavigator = aoNavigator.SelectSingleNode("@Key")
				If loKeyNode IsNot Nothing Then Me.Key = loKeyNode.Value
			End If

			PropertiesXmlReader.LoadData(Me.Properties, aoNavigator)

			For Each loItem As FilterBase In Me
				lsPath = String.Format("Parameters/*[Property[@Name='Variable']/Value={0:d}]", loItem.Variable.GetValue())
				loXml = aoNavigator.SelectSingleNode(lsPath)

				If loXml IsNot Nothing Then loItem.Read(loXml, abReadKey)
			Next

			lsPath = "Parameters/*[Property[@ID=1]/Value=6]"
			loXml = aoNavigator.SelectSingleNode(lsPath)

			If loXml IsNot Nothing Then
				loSingle = New FilterParameterSingle()
				loSingle.Read(loXml, abReadKey)
			End If

			' Runs after the main loop, so a PassRecounter node overrides whatever the PassCount
			' parameter read from Parameters; it is skipped when either the node or the parameter
			' is missing.
			If abReadRecounter Then
				loXml = aoNavigator.SelectSingleNode("PassRecounter/DataFilterParameter")
				loInt32 = Me.ItemAsInt32(eFilterVariable.PassCount)

				If loXml IsNot Nothing AndAlso loInt32 IsNot Nothing Then
					loInt32.Read(loXml, abReadKey)
				End If
			End If

			' Keeps only selected values Forward and Reverse, in that order, and drops any others.
			loByte = Me(eFilterVariable.RollerDirection)

			If loByte IsNot Nothing Then
				' loValues is shared by both normalisation blocks, so it is emptied first. For
				' example, stored selections Reverse, Forward become Forward, Reverse.
				loValues.Clear()

				If loByte.SelectedValues.GetValues().Contains(CByte(eRollerDirection.Forward)) Then
					loValues.Add(CByte(eRollerDirection.Forward))
				End If

				If loByte.SelectedValues.GetValues().Contains(CByte(eRollerDirection.Reverse)) Then
					loValues.Add(CByte(eRollerDirection.Reverse))
				End If

				loByte.SelectedValues.SetValues(loValues.ToArray())
			End If

			' Keeps only Oscillation, Static and Vibratory, in that order. The resulting array order
			' follows these checks, not the stored order.
			loByte = Me(eFilterVariable.CompactionMode)

			If loByte IsNot Nothing Then
				loValues.Clear()

				If loByte.SelectedValues.GetValues().Contains(CByte(eCompactionMode.Oscillation)) Then
					loValues.Add(CByte(eCompactionMode.Oscillation))
				End If

				If loByte.SelectedValues.GetValues().Contains(CByte(eCompactionMode.Static)) Then
					loValues.Add(CByte(eCompactionMode.Static))
				End If

				If loByte.SelectedValues.GetValues().Contains(CByte(eCompactionMode.Vibratory)) Then
					loValues.Add(CByte(eCompactionMode.Vibratory))
				End If

				loByte.SelectedValues.SetValues(loValues.ToArray())
			End If

			' Speed is reloaded from a node chosen by IsThermal rather than by the parameter's
			' Variable.
			loSingle = Me.ItemAsSingle(eFilterVariable.Speed)

			If loSingle IsNot Nothing Then

				If Me.IsThermal Then
					lsPath = "Parameters/DataFilterParameter[Property[@ID=1]/Value=13]"
				Else
					lsPath = "Parameters/DataFilterParameter[Property[@ID=1]/Value=2]"
				End If

				loXml = aoNavigator.SelectSingleNode(lsPath)

				' Variable is set after Read, so the value carried by the selected node does not
				' survive.
				If loXml IsNot Nothing Then
					loSingle.Read(loXml, abReadKey)
					loSingle.Variable.SetValue(17)
				End If

			End If

		End If
	End Sub

	''' <summary>
	''' Emits DataFilter with a Key attribute, the properties and a Parameters element holding every
	''' parameter in list order, which is the structure Read and Copy navigate.
	''' </summary>
	Friend Sub Write(ByVal aoWriter As XmlWriter)
		aoWriter.WriteStartElement("DataFilter")
		aoWriter.WriteAttributeString("Key", Me.Key)
		PropertiesXmlWriter.Write(Me.Properties, aoWriter)

		aoWriter.WriteStartElement("Parameters")
		For Each loParameter As FilterBase In Me.Items
			loParameter.Write(aoWriter)
		Next
		aoWriter.WriteEndElement()
		aoWriter.WriteEndElement()
	End Sub

	''' <summary>
	''' True if any parameter is configured; False for an empty filter.
	''' </summary>
	Public Function HasEnabledParameters() As Boolean
		Return Me.Any(Function(item) item.IsConfigured)
	End Function

	''' <summary>
	''' aoComparison must not be Nothing. Filters with different applicable counts, such as 3
	''' against 2, differ at once. Otherwise each applicable parameter needs a counterpart with the
	''' same Variable, applicability and configured state, and only applicable, configured pairs go
	''' through FilterBase.Matches. The second loop repeats the counterpart check from the other
	''' filter's side.
	''' </summary>
	Friend Function Matches(aoComparison As DataFilter) As Boolean

		If Me.ApplicableItems.Count <> aoComparison.ApplicableItems.Count Then
			Return False
		Else

			For Each loOriginal As FilterBase In Me.ApplicableItems
				Dim loModified As FilterBase = aoComparison.Parameter(loOriginal.Variable.GetValue())

				If loModified Is Nothing OrElse loOriginal.IsApplicable.GetValue() <> loModified.IsApplicable.GetValue() OrElse
				loOriginal.IsConfigured <> loModified.IsConfigured Then
					Return False
				ElseIf loOriginal.IsApplicable.GetValue() AndAlso loOriginal.IsConfigured Then

					If Not loOriginal.Matches(aoComparison.Parameter(loOriginal.Variable.GetValue())) Then
						Return False
					End If

				End If
			Next

			For Each loModified As FilterBase In aoComparison.ApplicableItems
				Dim loOriginal As FilterBase = Me.Parameter(loModified.Variable.GetValue())

				If loOriginal Is Nothing OrElse loModified.IsApplicable.GetValue() <> loOriginal.IsApplicable.GetValue() OrElse loModified.IsConfigured <> loOriginal.IsConfigured Then
					Return False
				ElseIf loModified.IsApplicable.GetValue() AndAlso loModified.IsConfigured Then

					If Not loModified.Matches(aoComparison.Parameter(loModified.Variable.GetValue())) Then
						Return False
					End If

				End If
			Next

			Return True

		End If

	End Function

	Public Function Copy() As DataFilter

		' CloseOutput False lets disposing the writer flush it without closing the MemoryStream,
		' which is then rewound and read back.
		Dim loSettings As New XmlWriterSettings With {.Encoding = Encoding.Unicode, .CloseOutput = False}
		Dim loXml As XPathDocument

		Using loStream As New IO.MemoryStream()
			Using loXmlWriter = XmlWriter.Create(loStream, loSettings)
				Me.Write(loXmlWriter)
			End Using

			loStream.Position = 0

			Using loXmlReader = XmlReader.Create(loStream)
				loXml = New XPathDocument(loXmlReader)
			End Using
		End Using

		Dim loDoc As XPathNavigator = loXml.CreateNavigator()
		' Moves from the document root to the DataFilter element, which is the context Read's
		' relative paths expect.
		loDoc.MoveToFirstChild()

		' Read is given False for the key, so the copy keeps its own generated Key; GeneratorID is
		' then emptied.
		Dim loDataFilter = New DataFilter()
		loDataFilter.Read(loDoc, False, False)
		loDataFilter.GeneratorID.SetValue(String.Empty)

		Return loDataFilter
	End Function

	''' <summary>
	''' Appends a copy of each parameter to aoTarget without clearing it; Add re-stamps each copy's
	''' Variable and hooks it to the target's change events.
	''' </summary>
	Public Sub CopyTo(ByVal aoTarget As DataFilter)

		If aoTarget Is Nothing Then _
			Throw New ArgumentNullException(NameOf(aoTarget))

		For Each loItem In Me.Items
			Dim loCopy As FilterBase = loItem.Copy(True)
			aoTarget.Add(loCopy.Variable.GetValue(), loCopy)
		Next

	End Sub

	''' <summary>
	''' Ensures that the data filter is properly marked as to whether or not DesignName is supported.
	''' </summary>
	Friend Sub RefreshApplicability(ByVal aoProject As Project)

		' Only DesignName parameters can become applicable here; every other parameter is set to
		' not applicable. DesignName is applicable as soon as one processed file in any machine
		' project has a non-empty DesignName, and the two Exit For steps stop both loops at that
		' file.
		For Each Item In Me
			Dim lbSupported As Boolean = False

			Select Case Item.Variable.GetValue()
				Case eFilterVariable.DesignName

					For Each loMachine In aoProject.MachineProjects
						For Each loFile In loMachine.ProcessedFiles

							If loFile.DesignName.Length > 0 Then
								lbSupported = True
								Exit For
							End If

						Next

						If lbSupported Then
							Exit For
						End If

					Next

				Case Else
					lbSupported = False
			End Select

			Item.IsApplicable.SetValue(lbSupported)

		Next

	End Sub

	''' <summary>
	''' A parameter is applicable if the data view of at least one processed file, chosen by that
	''' file's coverage type, has data for the parameter's source; the loop stops at the first such
	''' file. Three variables check fixed sources, and the rest use Variable.ToDataSource. With no
	''' processed files, every parameter becomes not applicable.
	''' </summary>
	Public Sub RefreshApplicability(ByVal aoProject As MachineProject)

		For Each Item In Me
			Dim lbSupported As Boolean = False

			For Each loFile In aoProject.ProcessedFiles
				Dim loView = aoProject.ObtainDataView(loFile.CoverageType.GetValue())
				Dim leSupport = Item.Variable.ToDataSource()

				Select Case Item.Variable.GetValue()

					Case eFilterVariable.ColdEdgeAndBracket
						lbSupported = loView.HasData(eDataSource.ColdEdgeAndMatSegments)

					Case eFilterVariable.AirVoids
						lbSupported = loView.HasData(eDataSource.SpatialAirVoid)

					Case eFilterVariable.DielectricDensity
						lbSupported = loView.HasData(eDataSource.SpatialAirVoid)

					Case Else
						lbSupported = loView.HasData(leSupport)

				End Select


				If lbSupported Then
					Exit For
				End If

			Next

			Item.IsApplicable.SetValue(lbSupported)

		Next

	End Sub

	''' <summary>
	''' Passes the unit system to every parameter.
	''' </summary>
	Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)

		For Each loItem As FilterBase In Me.Items
			loItem.SetUnits(aoUnits)
		Next

	End Sub

#End Region

End Class
