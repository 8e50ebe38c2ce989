' Combines time, data, location and function-selection filters into one named, keyed filter that
' narrows a list of matched row indexes of a MachineDataView and saves itself as an
' OperationFilter XML element. The constructor builds every child collection and subscribes to
' their change events, which all feed one PropertyChanged event, mostly with an empty property
' name. Read and Write mirror each other. CopyTo relies on both: it writes this filter to memory
' and reads it into the target. Filter applies the children in a fixed order and clears the index
' list when any child fails.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports Norrilia.Readers

''' <summary>
''' Filter on the concrete data of a <see cref="Common.MachineDataView" />
''' </summary>
Public Class OperationFilter
  Implements IFilter
  Implements INotifyPropertyChanged
  Implements IKey(Of String)

  ''' <summary>
  ''' A new filter starts with one default location filter, no time filters and a freshly generated
  ''' key, and the Properties handler is attached only after every add below.
  ''' </summary>
  Public Sub New()
    MyBase.New

    ' The Friend constructor replaces this generated key afterwards when a given key must be kept.
    Key = ReaderUtils.CreateKey()

    _LocationFilters = New LocationFilterCollection()
    LocationFilters.Add(New LocationFilter())
    AddHandler LocationFilters.CollectionChanged, AddressOf LocationFilters_CollectionChanged
    AddHandler LocationFilters.PropertyChanged, AddressOf LocationFilters_PropertyChanged

    _TimeFilters = New TimeFilterCollection()
    AddHandler TimeFilters.CollectionChanged, AddressOf TimeFilters_CollectionChanged
    AddHandler TimeFilters.PropertyChanged, AddressOf TimeFilters_PropertyChanged

    ' Must be after all other filters were added
    _Properties = New PropertyCollection()
    ' Each property is registered under its eProperty value, which the getters below use for
    ' lookup; "IsGenerated" has no accessor in this class.
    Properties.Add(CInt(eProperty.Name), NameOf(Name), eDataType.String)
    Properties.Add(CInt(eProperty.IsGenerated), "IsGenerated", eDataType.Boolean)
    Properties.Add(CInt(eProperty.IsReviewed), NameOf(IsReviewed), eDataType.Boolean)
    Properties.Add(CInt(eProperty.GeneratorID), NameOf(GeneratorID), eDataType.String)

    _DataFilter = New DataFilter()
    AddHandler DataFilter.Changed, AddressOf DataFilter_Changed

    _FunctionSelections = New ObservableKeyedCollection(Of eDataSource, FunctionSelection)
    AddHandler FunctionSelections.PropertyChanged, AddressOf FunctionSelectionChangedHandler

    ' Holds the raw outer XML of child elements that Read did not recognise, so Write can emit
    ' them again unchanged.
    _UnknownFilters = New List(Of String)()

    AddHandler Properties.PropertyChanged, AddressOf Properties_PropertyChanged
  End Sub

  ''' <summary>
  ''' Me.New first generates a key, which is then replaced by asKey; Copy uses this to keep or
  ''' assign a key.
  ''' </summary>
  Friend Sub New(ByVal asKey As String)
    Me.New()
    Key = asKey
  End Sub

#Region " Properties "

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Private ReadOnly Property Properties As PropertyCollection

  ''' <summary>
  ''' These values are the indexes passed to Properties.Add and the Item lookups; GeneratorID and
  ''' IsReviewed carry explicit values, so member order is not numeric order.
  ''' </summary>
  Private Enum eProperty
    None
    Name
    IsGenerated
    GeneratorID = 9
    IsReviewed = 3
  End Enum

  Private msKey As String

  ''' <seealso cref="IKey(Of TKey).Key" />
  Public Property Key As String Implements IKey(Of String).Key
    Get
      Return msKey
    End Get
    Private Set(value As String)
      msKey = value
    End Set
  End Property

  Public ReadOnly Property Name As TGString
    Get
      Return Properties.ItemAsString(eProperty.Name)
    End Get
  End Property

  ' <summary>
  ' Gives access to the IsReviewed property (nicer than always doing Properties.ItemAsBoolean(eProperty.IsReviewed))
  ' </summary>
  Public ReadOnly Property IsReviewed As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.IsReviewed)
    End Get
  End Property

  ''' <summary>
  ''' Unlike Name and IsReviewed, this is exposed as a plain string that reads and writes the
  ''' underlying property value; Copy writes "1" into it.
  ''' </summary>
  Public Property GeneratorID As String
    Get
      Return Properties.ItemAsString(eProperty.GeneratorID).GetValue()
    End Get
    Set(value As String)
      Properties.ItemAsString(eProperty.GeneratorID).SetValue(value)
    End Set
  End Property

  Public ReadOnly Property LocationFilters As LocationFilterCollection

  Public ReadOnly Property TimeFilters As TimeFilterCollection

  Public ReadOnly Property DataFilter As DataFilter

  Public ReadOnly Property FunctionSelections As ObservableKeyedCollection(Of eDataSource, FunctionSelection)

#End Region

#Region " Methods "
  ''' <summary>
  ''' An empty name follows the INotifyPropertyChanged convention that any property may have
  ''' changed.
  ''' </summary>
  Private Sub OnPropertyChanged(ByVal asPropertyname As String)
    RaiseEvent PropertyChanged(Me, New OperationFilterPropertyChangedEventArgs(asPropertyname))
  End Sub

#Region "Properties Changed Handler"
  ''' <summary>
  ''' A change to Name is forwarded with its own name, a change to IsReviewed raises nothing, and a
  ''' change to any other property raises an event with an empty name.
  ''' </summary>
  Private Sub Properties_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    Select Case e.PropertyName
      Case Me.Name.Name
        OnPropertyChanged(e.PropertyName)
      Case Me.IsReviewed.Name
      Case Else
        OnPropertyChanged(String.Empty)
    End Select
  End Sub

#End Region

#Region "Location Filter Handler"
  ''' <summary>
  ''' Only removals notify listeners; additions and other collection actions raise nothing here.
  ''' </summary>
  Private Sub LocationFilters_CollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
    If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then OnPropertyChanged(String.Empty)
  End Sub

  ''' <summary>
  ''' The child's key is added to the event so a listener can tell which location filter changed; a
  ''' sender that is not a LocationFilter makes the cast throw.
  ''' </summary>
  Private Sub LocationFilters_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    Dim eventArg = New OperationFilterPropertyChangedEventArgs(e.PropertyName, CType(sender, LocationFilter).Key)
    RaiseEvent PropertyChanged(Me, eventArg)
  End Sub

#End Region

#Region "Time Filter Handler"
  Private Sub TimeFilters_CollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
    If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then OnPropertyChanged(String.Empty)
  End Sub

  ''' <summary>
  ''' Same as the location handler: the changed time filter's key travels with the event.
  ''' </summary>
  Private Sub TimeFilters_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    Dim eventArg = New OperationFilterPropertyChangedEventArgs(e.PropertyName, CType(sender, TimeFilter).Key)
    RaiseEvent PropertyChanged(Me, eventArg)
  End Sub
#End Region

#Region "Data Filter Handler"
  ''' <summary>
  ''' Any change in the data filter, whatever its key, is reported as an all-properties change.
  ''' </summary>
  Private Sub DataFilter_Changed(
        ByVal asKey As String
      )
    OnPropertyChanged(String.Empty)
  End Sub

  Private Sub ColdEdgeFilter_PropertyChanged(
        ByVal sender As Object,
        ByVal e As PropertyChangedEventArgs
      )
    OnPropertyChanged(String.Empty)
  End Sub
#End Region

  ''' <summary>
  ''' Any property change on any function selection is reported as an all-properties change.
  ''' </summary>
  Private Sub FunctionSelectionChangedHandler(ByVal sender As FunctionSelection, ByVal e As PropertyChangedEventArgs)
    OnPropertyChanged(String.Empty)
  End Sub

#Region "Functions"
  ''' <summary>
  ''' Only location filters receive the unit system; time and data filters are left unchanged.
  ''' </summary>
  Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
    For Each oLF As LocationFilter In LocationFilters
      oLF.SetUnitSystem(aoUnits)
    Next oLF
  End Sub
#End Region

#End Region

#Region " I/O "
#Region "Filter parameter"
  Friend Sub Read(ByVal aoXML As XPath.XPathNavigator, ByVal abReadKey As Boolean)
    If (abReadKey) Then
      Key = aoXML.SelectSingleNode("@Key").Value
    End If

    PropertiesXmlReader.LoadData(Properties, aoXML)

    ' Fetched before the loop so that an old-format DataFilterParameter element is read into the
    ' FileID parameter.
    Dim dataFilterParam = DataFilter.ItemAsInt32(eFilterVariable.FileID)

    For Each oChildXML As XPath.XPathNavigator In aoXML.SelectChildren(XPath.XPathNodeType.Element)
      Select Case oChildXML.Name
        ' Property children were already consumed by PropertiesXmlReader.LoadData, so they are
        ' skipped here.
        Case "Property"
        Case "DataFilter"
          DataFilter.Read(oChildXML, True, True)

        Case "DataFilterParameter" 'Old format (OK 2013-06-28)
          dataFilterParam.Read(oChildXML, abReadKey)

        Case "LocationFilters" 'New format
          LocationFilters.Read(oChildXML, Not abReadKey)

        Case "TimeFilters" 'New format
          TimeFilters.Read(oChildXML, Not abReadKey)

        ' A bare TimeFilter element is read into a new filter and appended, while a TimeFilters
        ' element is read by the collection itself.
        Case "TimeFilter"
          Dim oFilter As New TimeFilter()
          oFilter.Read(oChildXML, Not abReadKey)
          TimeFilters.Add(oFilter)

        Case "ColdEdgeFilter"
          'Old format
          '<ColdEdgeFilter>
          '  <Property Flag="Name" />
          '  <Property Flag="UseTimeFilters"/>
          '  <Property Flag="FromDateTime" Value="2015-12-27T04:00:00-08:00" DataType="DateTime"/>
          '  <Property Flag="ToDateTime" Value="2016-01-06T04:00:00-08:00" DataType="DateTime"/>
          '</ColdEdgeFilter>
          dataFilterParam = DataFilter.Parameter(eFilterVariable.ColdEdgeAndBracket)
          ' If the data filter has no cold-edge parameter, the element is dropped rather than kept
          ' as unknown.
          If (dataFilterParam IsNot Nothing) Then
            dataFilterParam.Read(oChildXML, Not abReadKey)
            ' IsApplicable is forced to True with AllowEvents switched off for that one
            ' assignment, then switched back on.
            dataFilterParam.AllowEvents = False
            '2019-07-15
            'CDL History cold edges have no validate versions
            dataFilterParam.IsApplicable.SetValue(True)
            dataFilterParam.AllowEvents = True
          End If

        Case "FunctionSelections"
          ' Existing selections are discarded first; each new selection starts with
          ' eDataSource.None and its own Read fills it in.
          FunctionSelections.Clear()
          For Each oSelectionXML As XPath.XPathNavigator In oChildXML.SelectChildren(XPath.XPathNodeType.Element)
            Dim oSector As New FunctionSelection(eDataSource.None)
            oSector.Read(oSelectionXML, True)
            FunctionSelections.Add(oSector)
          Next oSelectionXML
        Case Else
          ' Unrecognised elements are appended as raw XML, and Write emits them again after the
          ' known children.
          UnknownFilters.Add(oChildXML.OuterXml())
      End Select
    Next oChildXML
  End Sub

  ''' <summary>
  ''' The FunctionSelections wrapper is always written, even when the collection is empty, and the
  ''' stored unknown elements follow it verbatim.
  ''' </summary>
  Friend Sub Write(ByVal aoWriter As XmlWriter)
    aoWriter.WriteStartElement("OperationFilter")
    aoWriter.WriteAttributeString("Version", "3")
    aoWriter.WriteAttributeString("Key", Key)

    PropertiesXmlWriter.Write(Properties, aoWriter)

    DataFilter.Write(aoWriter)
    LocationFilters.Write(aoWriter)
    TimeFilters.Write(aoWriter)

    aoWriter.WriteStartElement("FunctionSelections")
    For Each oSelection In FunctionSelections
      oSelection.Write(aoWriter)
    Next
    aoWriter.WriteEndElement() 'FunctionSelections

    'Write the unknown Filters also (if any)
    'based on info obtained in:
    'https://stackoverflow.com/questions/9447220/dump-a-xmlnode-into-an-xmlwriter-object
    For Each filterXML As String In UnknownFilters
      ' Each stored string is parsed with whitespace ignored and copied into the output through
      ' WriteNode.
      Using reader As New StringReader(filterXML)
        Dim settings As New XmlReaderSettings()
        settings.IgnoreWhitespace = True
        Using loXmlReader = XmlReader.Create(reader, settings)
          ' write current node and deeper
          ' this also advances reader to next node of same "level"
          aoWriter.WriteNode(loXmlReader, False)
        End Using
      End Using
    Next filterXML

    aoWriter.WriteEndElement() 'OperationFilter
  End Sub

#End Region

#End Region

#Region "Copy"
  ''' <summary>
  ''' True gives the copy a new key from the parameterless constructor, and False keeps this
  ''' filter's key; either way the copy's GeneratorID is then set to "1", whatever this filter
  ''' holds.
  ''' </summary>
  Public Function Copy(ByVal abCreateNewKey As Boolean) As OperationFilter
    Dim oTarget As OperationFilter
    If (abCreateNewKey) Then
      oTarget = New OperationFilter()
    Else
      oTarget = New OperationFilter(Key)
    End If
    CopyTo(oTarget)
    oTarget.GeneratorID = "1"

    Return oTarget
  End Function

  ''' <summary>
  ''' Works like Copy(Boolean), but the copy takes the caller's key.
  ''' </summary>
  Public Function Copy(ByVal asNewKey As String) As OperationFilter
    Dim oTarget As New OperationFilter(asNewKey)
    CopyTo(oTarget)
    oTarget.GeneratorID = "1"

    Return oTarget
  End Function

  ''' <summary>
  ''' Copies by a round trip: Write to a memory stream, parse it back into an XPathDocument, then
  ''' Read into the target without its key, so the target keeps the key it was built with.
  ''' </summary>
  Protected Sub CopyTo(ByVal aoTarget As OperationFilter)
    Dim oXMLWriterSettings As New XmlWriterSettings()
    oXMLWriterSettings.Encoding = System.Text.Encoding.Unicode
    ' CloseOutput False keeps the MemoryStream open when the writer is disposed, so the stream can
    ' be rewound and read.
    oXMLWriterSettings.CloseOutput = False
    Dim oSource As XPath.XPathDocument
    Dim oReader As XPath.XPathNavigator
    Dim oSourceParam As FilterBase
    Using oXMLStream As New MemoryStream()
      Using oWriter As XmlWriter = XmlWriter.Create(oXMLStream, oXMLWriterSettings)
        Me.Write(oWriter)
      End Using
      oXMLStream.Position = 0
      Using oReaderStream As XmlReader = XmlReader.Create(oXMLStream)
        oSource = New XPath.XPathDocument(oReaderStream)
      End Using
    End Using

    oReader = oSource.CreateNavigator()
    ' Moves from the document root to the OperationFilter element, so Read sees its attributes and
    ' children.
    oReader.MoveToFirstChild()

    aoTarget.Read(oReader, False)

    ' After the XML pass, each applicable data-filter parameter is copied directly: a parameter
    ' missing from the target is added as a copy, and an existing one is overwritten through
    ' CopyTo.
    For Each oSourceParam In DataFilter.ApplicableItems
      Dim oTargetParam = aoTarget.DataFilter.Parameter(oSourceParam.Variable.GetValue())
      If (oTargetParam Is Nothing) Then
        oTargetParam = oSourceParam.Copy(True)
        aoTarget.DataFilter.Add(oSourceParam.Variable.GetValue(), oTargetParam)
      Else
        oSourceParam.CopyTo(oTargetParam, True)
      End If
    Next oSourceParam
  End Sub

#End Region

#Region " Filtering "
  ''' <summary>
  ''' Narrows aoMatchedIndexes in place, in this order: time filters, configured data-filter
  ''' parameters except the cold-edge one, location filters, and the cold-edge parameter last. The
  ''' first failing step stops the chain, clears the list and returns False.
  ''' </summary>
  Friend Function Filter(
        ByVal aoView As MachineDataView,
        ByVal aoMatchedIndexes As FixedList(Of Int32),
        ByVal aoFilterInputs As FilterInputs
      ) As Boolean Implements IFilter.Filter
    Dim bOK As Boolean

    ' With no time filters everything passes. A single time filter is applied directly whatever
    ' its Source, but with two or more only the exclude and include sources below take part.
    If (TimeFilters.Count = 0) Then
      bOK = True
    ElseIf (TimeFilters.Count = 1) Then
      bOK = TimeFilters(0).Filter(aoView, aoMatchedIndexes, aoFilterInputs)
    Else
      Dim oFiltersToApply As IEnumerable(Of TimeFilter)
      Dim oMatchedIndexesLocal As FixedList(Of Int32)
      oFiltersToApply = From item In TimeFilters Where _
                        item.Source.GetValue() = eTimeFilterSource.ExcludeDate OrElse _
                        item.Source.GetValue() = eTimeFilterSource.ExcludeRange
      ' Exclusions run one after another on the shared list, each shrinking it further.
      If (oFiltersToApply.Any()) Then 'Apply all exclude first
        For Each filterItem In oFiltersToApply
          bOK = filterItem.Filter(aoView, aoMatchedIndexes, aoFilterInputs)
          If (Not bOK) Then Exit For
        Next filterItem
      Else
        bOK = True
      End If
      If (bOK) Then
        oFiltersToApply = From item In TimeFilters Where _
                          item.Source.GetValue() = eTimeFilterSource.Range OrElse _
                          item.Source.GetValue() = eTimeFilterSource.SpecificDate
        ' Each include filter runs on a fresh copy of the list left after exclusions, and the
        ' results are united. Example: {1,2,3,4,5} with a Range keeping {1,2} and a SpecificDate
        ' keeping {4} leaves {1,2,4}.
        If (oFiltersToApply.Any()) Then 'Then apply each include filter to the matches and join the results
          ' Stays Nothing until the first include filter succeeds, and is read only when all of
          ' them succeeded.
          Dim oReducedMatch As HashSet(Of Int32) = Nothing
          oMatchedIndexesLocal = New FixedList(Of Int32)(aoMatchedIndexes.Count())
          For Each filterItem In oFiltersToApply
            oMatchedIndexesLocal.Clear()
            oMatchedIndexesLocal.AddRange(aoMatchedIndexes.AsSegment())
            bOK = filterItem.Filter(aoView, oMatchedIndexesLocal, aoFilterInputs)
            If (Not bOK) Then Exit For
            If (oReducedMatch Is Nothing) Then
              oReducedMatch = New HashSet(Of Int32)(oMatchedIndexesLocal.AsSegment())
            Else
              oReducedMatch.UnionWith(oMatchedIndexesLocal.AsSegment())
            End If
          Next filterItem
          If (bOK) Then
            aoMatchedIndexes.Clear()
            aoMatchedIndexes.AddRange(oReducedMatch)
          End If
        End If
      End If
    End If
    ' The cold-edge parameter is held back here and applied only after the location filters.
    Dim oColdEdgeFilter As IFilter = Nothing
    ' This step runs only when the data filter reports enabled parameters, and parameters that are
    ' not configured are skipped.
    If (bOK) AndAlso DataFilter.HasEnabledParameters() Then
      For Each oParam As FilterBase In (From item In DataFilter.ApplicableItems Where item.IsConfigured())
        If (oParam.Variable.GetValue() = eFilterVariable.ColdEdgeAndBracket) Then
          oColdEdgeFilter = oParam
        Else
          bOK = oParam.Filter(aoView, aoMatchedIndexes, aoFilterInputs)
          If (Not bOK) Then Exit For
        End If
      Next oParam
    End If
    If (bOK) Then
      For Each oLocationFilter In LocationFilters
        bOK = oLocationFilter.Filter(aoView, aoMatchedIndexes, aoFilterInputs)
        If (Not bOK) Then Exit For
      Next oLocationFilter
    End If
    If (bOK) AndAlso (oColdEdgeFilter IsNot Nothing) Then
      bOK = oColdEdgeFilter.Filter(aoView, aoMatchedIndexes, aoFilterInputs)
    End If

    If (Not bOK) Then
      aoMatchedIndexes.Clear()
    End If

    Return bOK
  End Function

#End Region

#Region "Properties"

  Private ReadOnly Property UnknownFilters As List(Of String)

#End Region

#Region "Comparer"
  ''' <summary>
  ''' Two filters match when their names and their time, data and location filters match and their
  ''' function selections agree; key, IsReviewed and GeneratorID are not compared, and Nothing never
  ''' matches.
  ''' </summary>
  Friend Overridable Function Matches(ByVal aoComparison As OperationFilter) As Boolean
    If (aoComparison Is Nothing) Then
      Return False
    End If
    If Not Me.Name.ValueMatches(aoComparison.Name) Then
      Return False
    End If

    If Not Me.TimeFilters.Matches(aoComparison.TimeFilters) Then
      Return False
    End If

    If Not Me.DataFilter.Matches(aoComparison.DataFilter) Then
      Return False
    End If

    If Not Me.LocationFilters.Matches(aoComparison.LocationFilters) Then
      Return False
    End If

    ' Selections agree only when the counts are equal and none of this filter's selections is
    ' absent from the other; different counts return False without comparing contents.
    If Me.FunctionSelections.Count = aoComparison.FunctionSelections().Count Then
      Dim bDiff As Boolean = False
      Dim oDeletedInOther = Me.FunctionSelections.Except(aoComparison.FunctionSelections)
      bDiff = oDeletedInOther.Any()
      If Not bDiff Then
        Return True
      End If
    End If
    Return False
  End Function
#End Region
End Class
