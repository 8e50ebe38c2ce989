' Builds the view model for a temperature summary with up to two sublot statistics tables, one for
' Drs and one for Tsi, and copies either table to the clipboard as tab-separated text. The
' constructor alone decides which tables exist, which optional columns show and which table starts
' selected. Every property just returns a field set there, so the values stay fixed for the
' object's life. The two copy commands read those same visibility fields, so the copied columns
' follow the flags the properties expose.
Option Strict On
Option Explicit On

Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Text
Imports System.Linq
Imports Norrilia.Common
Imports Norrilia.Reports

Public NotInheritable Class AllSublotsTemperatureVM
  Inherits ContentVM
#Region " Class Variables "
  ''' <summary>
  ''' Built only when at least one analysis has Drs results; otherwise it stays Nothing.
  ''' </summary>
  Private _DrsStats As AllSublotsDrs
  Private _DrsVisibility As Windows.Visibility
  Private _DrsPriceVisibility As Windows.Visibility
  ''' <summary>
  ''' True when Drs results exist; the constructor selects Tsi only when this is False, so Drs wins
  ''' when both tables exist.
  ''' </summary>
  Private _DrsSelected As Boolean
  ''' <summary>
  ''' Built only when at least one analysis has Tsi results; otherwise it stays Nothing.
  ''' </summary>
  Private _TsiStats As AllSublotsTsi
  Private _TsiStatsVisibility As Windows.Visibility
  ''' <summary>
  ''' One flag governs all three Tsi category columns (standard deviation, Tsvi and Tsi), in both
  ''' the header and the rows.
  ''' </summary>
  Private _TsiCategoriesVisibility As Windows.Visibility
  Private _TsiPriceVisibility As Windows.Visibility
  Private _TsiSelected As Boolean

#End Region

#Region " Properties "

  Public ReadOnly Property DrsStats As AllSublotsDrs
    Get
      Return _DrsStats
    End Get
  End Property

  Public ReadOnly Property DrsVisibility As Windows.Visibility
    Get
      Return _DrsVisibility
    End Get
  End Property

  Public ReadOnly Property DrsPriceVisibility As Windows.Visibility
    Get
      Return _DrsPriceVisibility
    End Get
  End Property

  Public ReadOnly Property DrsSelected As Boolean
    Get
      Return _DrsSelected
    End Get
  End Property

  Public ReadOnly Property TsiStats As AllSublotsTsi
    Get
      Return _TsiStats
    End Get
  End Property

  Public ReadOnly Property TsiStatsVisibility As Windows.Visibility
    Get
      Return _TsiStatsVisibility
    End Get
  End Property

  Public ReadOnly Property TsiCategoriesVisibility As Windows.Visibility
    Get
      Return _TsiCategoriesVisibility
    End Get
  End Property

  Public ReadOnly Property TsiPriceVisibility As Windows.Visibility
    Get
      Return _TsiPriceVisibility
    End Get
  End Property

  Public ReadOnly Property TsiSelected As Boolean
    Get
      Return _TsiSelected
    End Get
  End Property

#End Region

#Region " Structure Command "

  ''' <summary>
  ''' Copies the Drs table; the Boolean parameter chooses whether a caption row comes first.
  ''' </summary>
  Public ReadOnly Property CopyToClipboardDrs As New RelayCommand(Of Boolean)(AddressOf CopyToClipboardExecuteDrs, False)
  Public Sub CopyToClipboardExecuteDrs(abIncludeHeaders As Boolean)

    Dim lsb As New StringBuilder
    If abIncludeHeaders Then
      lsb.Append(DrsStats.FilterGroupCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(DrsStats.OperationFilterCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(DrsStats.StartDistanceCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(DrsStats.SublotLengthCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(DrsStats.DrsValueCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(DrsStats.DrsCategoryCaption)
      ' The price column is checked separately for the header and for each row, so header and rows
      ' carry the same columns.
      If DrsPriceVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(DrsStats.PriceAdjustmentCaption)
      End If
      lsb.AppendLine()

    End If

    ' Each item gives one line: group, operation, start distance, sublot length, Drs value and
    ' category, then price if shown.
    For Each loItem In DrsStats.Items
      lsb.Append(loItem.FilterGroupName)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.OperationFilterName)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.StartDistance)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.SublotLength)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.Drs)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.DrsCategory)
      If DrsPriceVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(loItem.PriceAdjustment)
      End If
      ' Data rows end with a tab before the line break; the header row does not.
      lsb.Append(ControlChars.Tab)
      lsb.AppendLine()

    Next loItem

    ' Replaces the clipboard contents with the whole table as one text block.
    Windows.Clipboard.SetText(lsb.ToString)

  End Sub

  ''' <summary>
  ''' Copies the Tsi table in the same tab-separated layout as the Drs copy.
  ''' </summary>
  Public ReadOnly Property CopyToClipboardTsi As New RelayCommand(Of Boolean)(AddressOf CopyToClipboardExecuteTsi, False)
  Public Sub CopyToClipboardExecuteTsi(abIncludeHeaders As Boolean)

    Dim lsb As New StringBuilder
    If abIncludeHeaders Then
      lsb.Append(TsiStats.FilterGroupCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(TsiStats.OperationFilterCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(TsiStats.StartDistanceCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(TsiStats.SublotLengthCaption)
      lsb.Append(ControlChars.Tab)
      lsb.Append(TsiStats.StandardDeviationCaption)
      ' Each category column follows its value column. With categories on, the order is standard
      ' deviation, its category, Tsvi, its category, Tsi, its category; with them off, only the
      ' three values remain.
      If TsiCategoriesVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(TsiStats.StandardDeviationCategoryCaption)
      End If
      lsb.Append(ControlChars.Tab)
      lsb.Append(TsiStats.TsviCaption)
      If TsiCategoriesVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(TsiStats.TsviCategoryCaption)
      End If
      lsb.Append(ControlChars.Tab)
      lsb.Append(TsiStats.TsiCaption)
      If TsiCategoriesVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(TsiStats.TsiCategoryCaption)
      End If
      ' Price comes last and is independent of the category flag. For example, with categories off
      ' and price on, the header has eight captions.
      If TsiPriceVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(TsiStats.PriceAdjustmentCaption)
      End If
      lsb.AppendLine()

    End If

    For Each loItem In TsiStats.Items
      lsb.Append(loItem.FilterGroupName)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.OperationFilterName)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.StartDistance)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.SublotLength)
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.StandardDeviation)
      If TsiCategoriesVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(loItem.StandardDeviationCategory)
      End If
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.Tsvi)
      If TsiCategoriesVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(loItem.TsviCategory)
      End If
      lsb.Append(ControlChars.Tab)
      lsb.Append(loItem.Tsi)
      If TsiCategoriesVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(loItem.TsiCategory)
      End If
      If TsiPriceVisibility = Windows.Visibility.Visible Then
        lsb.Append(ControlChars.Tab)
        lsb.Append(loItem.PriceAdjustment)
      End If
      lsb.Append(ControlChars.Tab)

      lsb.AppendLine()

    Next loItem

    Windows.Clipboard.SetText(lsb.ToString)

  End Sub

#End Region

#Region " Constructor "
  ''' <summary>
  ''' Each table is built from the whole collection as soon as any single analysis has the matching
  ''' results.
  ''' </summary>
  Friend Sub New(aoFilterLibrary As FilterLibrary,
                 aoTemperatureSpec As DataSpecTemperature,
                 aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
                 aoDisplayUnits As UnitInformation)

    ' One analysis with Drs results is enough to build and show the Drs table.
    If aoAnalyses.Any(Function(item) item.HasDrsResults) Then
      _DrsStats = New AllSublotsDrs(aoFilterLibrary,
                                    aoAnalyses,
                                    aoTemperatureSpec.DifferentialThresholds,
                                    aoDisplayUnits,
                                    False)

      _DrsVisibility = Windows.Visibility.Visible
      _DrsSelected = True

      ' The price column follows the temperature spec's differential pricing switch.
      If aoTemperatureSpec.DifferentialPricing.IsEnabled.GetValue Then
        _DrsPriceVisibility = Windows.Visibility.Visible

      Else
        _DrsPriceVisibility = Windows.Visibility.Collapsed

      End If

    Else
      ' With no Drs results only the table visibility is set. The price visibility keeps the enum
      ' default, Visible, and DrsSelected stays False.
      _DrsVisibility = Windows.Visibility.Collapsed

    End If

    ' Tsi statistics are built from the semivariogram settings rather than the differential
    ' thresholds used for Drs.
    If aoAnalyses.Any(Function(item) item.HasTsiResults) Then
      _TsiStats = New AllSublotsTsi(aoFilterLibrary,
                                    aoAnalyses,
                                    aoTemperatureSpec.Semivariogram,
                                    aoDisplayUnits,
                                    False)

      _TsiStatsVisibility = Windows.Visibility.Visible

      ' The category columns follow the Tsi specification's enabled switch.
      If aoTemperatureSpec.Semivariogram.TsiSpecification.IsEnabled.GetValue Then
        _TsiCategoriesVisibility = Windows.Visibility.Visible

      Else
        _TsiCategoriesVisibility = Windows.Visibility.Collapsed

      End If

      ' Relies on the Drs block running first, so Tsi starts selected only when no Drs table was
      ' built. For example, Drs and Tsi results together give DrsSelected True and TsiSelected
      ' False; Tsi results alone give TsiSelected True.
      If Not DrsSelected Then
        _TsiSelected = True
      End If

      ' The price column follows the Tsi pricing switch, independently of the category switch.
      If aoTemperatureSpec.Semivariogram.TsiPricing.IsEnabled.GetValue Then
        _TsiPriceVisibility = Windows.Visibility.Visible

      Else
        _TsiPriceVisibility = Windows.Visibility.Collapsed

      End If

    Else
      ' When Drs results are also absent, neither table is selected.
      _TsiStatsVisibility = Windows.Visibility.Collapsed

    End If

  End Sub
#End Region

End Class
