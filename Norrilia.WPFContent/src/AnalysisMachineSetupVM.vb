' A view model for editing a machine project's analysis settings: radius and sublot length as
' text, switches for sublots, semivariogram and paver stops, and checkable lists of coverage types
' and measurements. The constructor reads the project's settings while Ready is False, so property
' setters only touch local fields. It then builds both lists, calls UpdateViewModel and sets
' Ready. From then on the scalar setters write through to AnalysisSettings at once, while the
' checked states of the two lists reach the settings only when UpdateModel is called.
Imports System.Collections.ObjectModel
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win

Public NotInheritable Class AnalysisMachineSetupVM
   Inherits ContentVM

#Region " FIELDS "

   ''' <summary>
   ''' Radius and sublot length are kept as the text the user typed, so text that cannot be parsed
   ''' stays visible even though the settings keep their last valid number.
   ''' </summary>
   Private mRadius As String
   Private mRadiusName As String
   Private mBaselengthName As String
   Private mSublotLengthName As String
   Private mAllowSublots As Boolean
   Private mSublotLength As String

#End Region  ' FIELDS

#Region " PROPERTIES "

   Public Overloads Property Radius As String
      Get
         Return mRadius
      End Get
      Set
         ' The settings are written only when [Set] returns True and construction has finished.
         ' Text that fails Single.TryParse under the current culture, such as "abc", leaves
         ' AnalysisSettings.Radius unchanged.
         If [Set](mRadius, Value, "Radius") AndAlso Ready Then
            Dim val As Single
            If Single.TryParse(Value, val) Then
               AnalysisSettings.Radius.SetValue(val)
            End If
         End If
      End Set
   End Property

   Public Overloads Property RadiusName As String
      Get
         Return mRadiusName
      End Get
      Private Set
         [Set](mRadiusName, Value, "RadiusName")
      End Set
   End Property

   Public Overloads Property BaselengthName As String
      Get
         Return mBaselengthName
      End Get
      Set
         [Set](mBaselengthName, Value, "BaselengthName")
      End Set
   End Property

   Public Overloads Property SublotLengthName As String
      Get
         Return mSublotLengthName
      End Get
      Private Set
         [Set](mSublotLengthName, Value, "SublotLengthName")
      End Set
   End Property

   ''' <summary>
   ''' The getter reads the settings rather than mAllowSublots, so the displayed state always
   ''' reflects the model once Ready is True.
   ''' </summary>
   Public Overloads Property AllowSublots As Boolean
      Get
         Return AnalysisSettings.IncludeSublots.GetValue()
      End Get
      Set
         ' During construction Ready is False, so only the local field is updated and change
         ' notification is raised.
         If Ready Then
            AnalysisSettings.IncludeSublots.SetValue(Value)
         End If

         [Set](mAllowSublots, Value, "AllowSublots")
      End Set
   End Property

   Public Overloads Property AllowSemivariogram As Boolean
      Get
         Return AnalysisSettings.IncludeSVG.GetValue()
      End Get
      Set
         If Ready Then
            AnalysisSettings.IncludeSVG.SetValue(Value)
         End If
      End Set
   End Property

   Public Overloads Property SublotLength As String
      Get
         Return mSublotLength
      End Get
      Set
         ' The same rule applies as for Radius: the value is stored only after a reported change,
         ' once ready, and if it parses as a Single.
         If [Set](mSublotLength, Value, "SublotLength") AndAlso Ready Then
            Dim val As Single
            If Single.TryParse(Value, val) Then
               AnalysisSettings.SublotLength.SetValue(val)
            End If
         End If
      End Set
   End Property

   Public Overloads Property MinPaverStop As Integer
      Get
         Return AnalysisSettings.MinPaverStop.GetValue()
      End Get
      Set
         If Ready Then
            AnalysisSettings.MinPaverStop.SetValue(Value)
         End If
      End Set
   End Property

   Public Overloads Property RemoveStops As Boolean
      Get
         Return AnalysisSettings.RemovePaverStops.GetValue()
      End Get
      Set
         If Ready Then
            AnalysisSettings.RemovePaverStops.SetValue(Value)
         End If
      End Set
   End Property

   Private ReadOnly Property AnalysisSettings As MachineAnalysisSettings
   Public ReadOnly Property IsThermalProfiling As Boolean
   Public ReadOnly Property MeasurementList As ObservableItemCollection(Of CheckedListItem(Of eDataSource))
   Public ReadOnly Property DataSourceList As ReadOnlyCollection(Of CheckedListItem(Of eCoverageType))
   Public ReadOnly Property MachineCategoryList As ReadOnlyCollection(Of ListItem(Of eMachineCategory))
   Public ReadOnly Property SelectedMachineProject As MachineProject

#End Region  ' PROPERTIES

#Region " CONSTRUCTOR "

   Public Sub New(aoMachineProject As MachineProject)
      ' Ready stays False until the end, so the assignments below do not write values back into
      ' the settings they were just read from.
      Ready = False

      _SelectedMachineProject = aoMachineProject
      _IsThermalProfiling = SelectedMachineProject.Category = eMachineCategory.PavingThermalProfiler
      _AnalysisSettings = SelectedMachineProject.AnalysisSettings

      AllowSemivariogram = AnalysisSettings.IncludeSVG.GetValue()
      AllowSublots = AnalysisSettings.IncludeSublots.GetValue()
      MinPaverStop = AnalysisSettings.MinPaverStop.GetValue()
      RemoveStops = AnalysisSettings.RemovePaverStops.GetValue()

      Dim loDataList = New Collection(Of CheckedListItem(Of eCoverageType))
      Dim liDefaultCoverage As eCoverageType
      ' With gridding allowed the list offers Layers, Standards and Gridded; otherwise it offers
      ' only Full. Each item starts checked if the settings already contain that coverage.
      If SelectedMachineProject.GriddingAllowed Then
         liDefaultCoverage = eCoverageType.Layers
         Dim loItem = New CheckedListItem(Of eCoverageType)(CoverageType.ToString(liDefaultCoverage), liDefaultCoverage) With {.Checked = AnalysisSettings.Coverages.Contains(liDefaultCoverage)}
         loDataList.Add(loItem)

         liDefaultCoverage = eCoverageType.Standards
         loItem = New CheckedListItem(Of eCoverageType)(CoverageType.ToString(liDefaultCoverage), liDefaultCoverage) With {.Checked = AnalysisSettings.Coverages.Contains(liDefaultCoverage)}
         loDataList.Add(loItem)

         liDefaultCoverage = eCoverageType.Gridded
         loItem = New CheckedListItem(Of eCoverageType)(CoverageType.ToString(liDefaultCoverage), liDefaultCoverage) With {.Checked = AnalysisSettings.Coverages.Contains(liDefaultCoverage)}
         loDataList.Add(loItem)

         ' The default is reset to Standards, so the data view below is obtained for Standards
         ' rather than for Gridded, the last item added.
         liDefaultCoverage = eCoverageType.Standards
      Else
         liDefaultCoverage = eCoverageType.Full
         Dim loItem = New CheckedListItem(Of eCoverageType)(CoverageType.ToString(liDefaultCoverage), liDefaultCoverage) With {.Checked = AnalysisSettings.Coverages.Contains(liDefaultCoverage)}
         loDataList.Add(loItem)
      End If
      _DataSourceList = New ReadOnlyCollection(Of CheckedListItem(Of eCoverageType))(loDataList)

      ' The measurement list is filled only when a data view exists for the default coverage;
      ' otherwise it stays empty.
      Dim loDataView = SelectedMachineProject.ObtainDataView(liDefaultCoverage)
      Dim loMeasList = New List(Of CheckedListItem(Of eDataSource))(AnalysisSettings.Specification.DataSpecifications.Count)
      If loDataView IsNot Nothing Then
         For Each loSpec In AnalysisSettings.Specification.DataSpecifications
            ' A key is listed only if the project can contain it, and a key already in the list is
            ' skipped, so each measurement appears at most once.
            If SelectedMachineProject.CanContain(loSpec.Key) AndAlso Not loMeasList.Any(Function(item) item.Value = loSpec.Key) Then
               Dim loItem = New CheckedListItem(Of eDataSource)(MachineProject.MeasurementToString(loSpec.Key), loSpec.Key) With {.Checked = AnalysisSettings.Measurements.Contains(loSpec.Key)}
               loMeasList.Add(loItem)
            End If
         Next
      End If
      loMeasList.Sort()
      _MeasurementList = New ObservableItemCollection(Of CheckedListItem(Of eDataSource))(loMeasList)

      UpdateViewModel()

      Ready = True
   End Sub

#End Region  ' CONSTRUCTOR

#Region " METHODS "

   ''' <summary>
   ''' Each name is the localized label followed by the unit postfix of the setting's numeric info.
   ''' </summary>
   Friend Sub UpdateViewModel()
      Radius = AnalysisSettings.Radius.ToString()
      RadiusName = Norrilia.Languages.Strings.Radius & AnalysisSettings.Radius.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.MeasurePostfix)

      SublotLength = AnalysisSettings.SublotLength.ToString()
      SublotLengthName = Norrilia.Languages.Strings.SublotLength & AnalysisSettings.SublotLength.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.MeasurePostfix)
   End Sub

   ''' <summary>
   ''' Copies the checked items of both lists back into the settings. Each setting receives the
   ''' values of the checked items, or an empty array if none is checked.
   ''' </summary>
   Public Sub UpdateModel()
      ' update measurement types
      Dim loTypes = New List(Of Integer)
      For Each loItem In MeasurementList
         ' check if this data is included in the preview
         If loItem.Checked Then
            loTypes.Add(loItem.Value)
         End If
      Next
      AnalysisSettings.Measurements.SetValues(loTypes.ToArray())

      ' update data coverage
      loTypes.Clear()
      For Each loItem In DataSourceList
         If loItem.Checked Then
            loTypes.Add(loItem.Value)
         End If
      Next
      AnalysisSettings.Coverages.SetValues(loTypes.ToArray())
   End Sub

#End Region  ' METHODS

End Class
