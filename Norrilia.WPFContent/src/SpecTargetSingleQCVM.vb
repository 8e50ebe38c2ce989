' Edits one lower and upper limit pair held by a SpecTargetRange. Each bound has a comparison
' picked from a fixed list and a value typed as text, and there is also an enable switch and a
' read-only summary. UpdateData must run first: it attaches the model and copies its state into
' the bindable properties while Ready is False, so the setters only fill their fields and write
' nothing back. Once Ready is True, each edit from the view is parsed or mapped, written to the
' model and followed by UpdateSummary, which asks the model for fresh summary text. A number that
' fails to parse raises a field error instead of reaching the model.
Option Strict On
Option Explicit On

Imports System.Windows.Controls
Imports Norrilia.Common
Imports Norrilia.Languages
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Norrilia.Reports


Public Class SpecTargetSingleQCVM
   Inherits ContentVM


   Public Property UseThresholds As Boolean
      Get
         Return mUseThresholds
      End Get
      Set
         ' The model's enable flag is written on every change, whether or not Ready is set, so
         ' loading in UpdateData also writes the model's own value back to it.
         If SetProperty(mUseThresholds, Value, "UseThresholds") Then
            Me.Model.IsEnabled.SetValue(Value)
         End If
      End Set
   End Property
   Dim mUseThresholds As Boolean


   Public Property MinComparison As LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)
      Get
         Return mMinComparison
      End Get
      Set
         If (SetProperty(mMinComparison, Value, "MinComparison")) Then
            ' MinValueEnabled follows the choice even while loading. Choosing None turns it off,
            ' and the stored minimum value is left as it was.
            Me.MinValueEnabled = (MinComparison.Value <> Norrilia.Readers.eComparison.None)
            ' Ready stays False until UpdateData finishes, so loading a target never writes to the
            ' model or rebuilds the summary.
            If (Me.Ready) Then
               Me.Model.MinComparison.SetValue(Me.MinComparison.Value)
               Me.UpdateSummary()
            End If
         End If
      End Set
   End Property
   Dim mMinComparison As LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)

   Public Property MinValueEnabled As Boolean
      Get
         Return mMinValueEnabled
      End Get
      Set
         SetProperty(mMinValueEnabled, Value, "MinValueEnabled")
      End Set
   End Property
   Dim mMinValueEnabled As Boolean

   Public Property MinValue As String
      Get
         Return mMinValue
      End Get
      Set
         ' Parsing uses Single.TryParse with the current culture. For example, "12.5" in a culture
         ' with a point decimal gives 12.5, which is written to the model; the summary is then
         ' rebuilt and any earlier error is cleared. "abc" fails, so the error is added and the
         ' model keeps its previous minimum.
         If (SetProperty(mMinValue, Value, "MinValue") AndAlso Me.Ready) Then
            Dim lnValue As Single
            If (Single.TryParse(Me.MinValue, lnValue)) Then
               Me.Model.MinValue.SetValue(lnValue)
               Me.UpdateSummary()
               Me.RemoveError(Me.MinValueErrorMessage, "MinValue")
            Else
               Me.AddError(Me.MinValueErrorMessage, "MinValue")
            End If
         End If
      End Set
   End Property
   Dim mMinValue As String


   Public Property MaxComparison As LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)
      Get
         Return mMaxComparison
      End Get
      Set
         If (SetProperty(mMaxComparison, Value, "MaxComparison")) Then
            Me.MaxValueEnabled = (MaxComparison.Value <> Norrilia.Readers.eComparison.None)
            If (Me.Ready) Then
               Me.Model.MaxComparison.SetValue(Me.MaxComparison.Value)
               Me.UpdateSummary()
            End If
         End If
      End Set
   End Property
   Dim mMaxComparison As LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)

   Public Property MaxValueEnabled As Boolean
      Get
         Return mMaxValueEnabled
      End Get
      Set
         SetProperty(mMaxValueEnabled, Value, "MaxValueEnabled")
      End Set
   End Property
   Dim mMaxValueEnabled As Boolean

   Public Property MaxValue As String
      Get
         Return mMaxValue
      End Get
      Set
         ' Same parse, write and error handling as MinValue, applied to the upper bound.
         If (SetProperty(mMaxValue, Value, "MaxValue") AndAlso Me.Ready) Then
            Dim lnValue As Single
            If (Single.TryParse(Me.MaxValue, lnValue)) Then
               Me.Model.MaxValue.SetValue(lnValue)
               Me.UpdateSummary()
               Me.RemoveError(Me.MaxValueErrorMessage, "MaxValue")
            Else
               Me.AddError(Me.MaxValueErrorMessage, "MaxValue")
            End If
         End If
      End Set
   End Property
   Dim mMaxValue As String

   Public Property Summary As String
      Get
         Return mSummary
      End Get
      Set
         SetProperty(mSummary, Value, "Summary")
      End Set
   End Property
   Dim mSummary As String

   Public Property MinValueCaption As String
      Get
         Return mMinValueCaption
      End Get
      Private Set
         SetProperty(mMinValueCaption, Value, "MinValueCaption")
      End Set
   End Property
   Dim mMinValueCaption As String
   Public Property MaxValueCaption As String
      Get
         Return mMaxValueCaption
      End Get
      Private Set
         SetProperty(mMaxValueCaption, Value, "MaxValueCaption")
      End Set
   End Property
   Dim mMaxValueCaption As String
   ''' <summary>
   ''' Set by UpdateData. The setters and UpdateSummary read it without a null check.
   ''' </summary>
   Private Property Model As SpecTargetRange
   ''' <summary>
   ''' Built once in the constructor, so AddError and RemoveError always receive the same text and a
   ''' raised error can be matched and removed later.
   ''' </summary>
   Private ReadOnly Property MinValueErrorMessage As String
   Private ReadOnly Property MaxValueErrorMessage As String


   Public ReadOnly Property MinComparisons As Collection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))
   Public ReadOnly Property MaxComparisons As Collection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))

   Public Sub New()

      ' Each list starts with None so a bound can be switched off. The minimum offers only
      ' greater-than forms and the maximum only less-than forms, and each value appears once,
      ' which the SingleOrDefault lookups in UpdateData rely on.
      Me._MinComparisons = New Collection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))()
      Me.MinComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Norrilia.Common.Comparison.ToString(Norrilia.Readers.eComparison.None), Norrilia.Readers.eComparison.None))
      Me.MinComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.GreaterThanOrEqual), Norrilia.Readers.eComparison.GreaterThanOrEqual))
      Me.MinComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.GreaterThan), Norrilia.Readers.eComparison.GreaterThan))

      Me._MaxComparisons = New Collection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))()
      Me.MaxComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.None), Norrilia.Readers.eComparison.None))
      Me.MaxComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.LessThan), Norrilia.Readers.eComparison.LessThan))
      Me.MaxComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.LessThanOrEqualTo), Norrilia.Readers.eComparison.LessThanOrEqualTo))

      ' Strings.ValidationNumber is used as the format, with the bound's name as its argument.
      Me._MinValueErrorMessage = String.Format(Globalization.CultureInfo.CurrentCulture, Strings.ValidationNumber, Strings.Minimum)
      Me._MaxValueErrorMessage = String.Format(Globalization.CultureInfo.CurrentCulture, Strings.ValidationNumber, Strings.Maximum)
   End Sub
   ''' <summary>
   ''' Loads a target into the view model. A Nothing target leaves every other property and Ready
   ''' unchanged, and only Model becomes Nothing.
   ''' </summary>
   Public Sub UpdateData(ByVal aoTarget As SpecTargetRange)
      Me.Model = aoTarget
      If (Me.Model IsNot Nothing) Then
         Ready = False
         Me.UseThresholds = Me.Model.IsEnabled.GetValue()
         If (Me.Model.MinValue.NumericInfo.HasUnits) Then
            ' The unit's short name is appended directly to the caption text, with no separator
            ' added here.
            Me.MinValueCaption = Strings.Minimum + Me.Model.MinValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.ShortName)
         Else
            Me.MinValueCaption = Strings.Minimum
         End If
         Me.MinValue = Me.Model.MinValue.ToString()
         ' The setter skips validation while Ready is False, so this clears any error left over
         ' from the previously loaded target.
         Me.RemoveError(Me.MinValueErrorMessage, "MinValue")
         ' Maps the model's stored comparison back to the matching list item, so the selection is
         ' one of the objects the view offers in its list.
         Me.MinComparison = (From item In Me.MinComparisons Where item.Value = Me.Model.MinComparison.GetValue()).SingleOrDefault()
         If (Me.Model.MaxValue.NumericInfo.HasUnits) Then
            Me.MaxValueCaption = Strings.Maximum + Me.Model.MaxValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.ShortName)
         Else
            Me.MaxValueCaption = Strings.Maximum
         End If
         Me.MaxValue = Me.Model.MaxValue.ToString()
         Me.RemoveError(Me.MaxValueErrorMessage, "MaxValue")
         Me.MaxComparison = (From item In Me.MaxComparisons Where item.Value = Me.Model.MaxComparison.GetValue()).SingleOrDefault()
         ' Built once here, because the setters above did not rebuild the summary while Ready was
         ' False.
         Me.UpdateSummary()
         Ready = True
      End If
   End Sub
   Private Sub UpdateSummary()
      Me.Summary = Me.Model.CreateSummary()
   End Sub
End Class
