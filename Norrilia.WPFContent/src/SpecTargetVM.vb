' Edits a range target that also carries a target percentage: a minimum and a maximum, each with a
' comparison and a value typed as text, plus a percentage. UpdateData must run first. It requires
' a SpecTargetRangePercent, chooses whole-number or decimal parsing for the two bounds, resets
' errors and captions, and copies the model's values in while Ready is False so nothing is written
' back. After that, each edit is either parsed, stored in the model and followed by
' UpdateCumulativeSummary, or flagged as a field error.
Option Strict On
Option Explicit On

Imports Norrilia.Common
Imports Norrilia.Languages
Imports System.Collections.ObjectModel
Imports Norrilia.Reports

Public Class SpecTargetVM
   Inherits ContentVM


   ''' <summary>
   ''' Set by UpdateData. It picks whole-number parsing for MinValue and MaxValue and the
   ''' whole-number error text.
   ''' </summary>
   Private Property IsInteger As Boolean

   Public Property MinComparison As LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)
      Get
         Return mMinComparison
      End Get
      Set
         If (SetProperty(mMinComparison, Value, "MinComparison")) Then
            Me.MinValueEnabled = (MinComparison.Value <> Norrilia.Readers.eComparison.None)
            ' The model is written only after UpdateData has finished. MinValueEnabled above is
            ' updated even during loading.
            If (Me.Ready) Then
               Me.Model.MinComparison.SetValue(Me.MinComparison.Value)
               Me.UpdateCumulativeSummary()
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
         ' With IsInteger set, Integer.TryParse rejects a decimal point, so "7" is stored as 7 but
         ' "7.0" adds the whole-number error. In decimal mode, Single.TryParse accepts "7.0" and
         ' stores 7. On any failure the model keeps its last good value.
         If (SetProperty(mMinValue, Value, "MinValue") AndAlso Me.Ready) Then
            Dim lnValue As Integer
            If (Me.IsInteger) Then
               If (Integer.TryParse(Me.MinValue, lnValue)) Then
                  Me.Model.MinValue.SetValue(lnValue)
                  Me.UpdateCumulativeSummary()
                  Me.RemoveError(Me.MinValueErrorMessage, "MinValue")
               Else
                  Me.AddError(Me.MinValueErrorMessage, "MinValue")
               End If
            Else
               Dim lnValueSingle As Single
               If (Single.TryParse(Me.MinValue, lnValueSingle)) Then
                  Me.Model.MinValue.SetValue(lnValueSingle)
                  Me.UpdateCumulativeSummary()
                  Me.RemoveError(Me.MinValueErrorMessage, "MinValue")
               Else
                  Me.AddError(Me.MinValueErrorMessage, "MinValue")
               End If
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
               Me.UpdateCumulativeSummary()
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
         ' Same rules as MinValue, written as an ElseIf chain: whole-number mode never falls back
         ' to the Single parse.
         If (SetProperty(mMaxValue, Value, "MaxValue") AndAlso Me.Ready) Then
            Dim lnValue As Single
            Dim lnValueInteger As Integer
            If (Me.IsInteger) Then
               If (Integer.TryParse(Me.MaxValue, lnValueInteger)) Then
                  Me.Model.MaxValue.SetValue(lnValueInteger)
                  Me.UpdateCumulativeSummary()
                  Me.RemoveError(Me.MaxValueErrorMessage, "MaxValue")
               Else
                  Me.AddError(Me.MaxValueErrorMessage, "MaxValue")
               End If
            ElseIf (Single.TryParse(Me.MaxValue, lnValue)) Then
               Me.Model.MaxValue.SetValue(lnValue)
               Me.UpdateCumulativeSummary()
               Me.RemoveError(Me.MaxValueErrorMessage, "MaxValue")
            Else
               Me.AddError(Me.MaxValueErrorMessage, "MaxValue")
            End If
         End If
      End Set
   End Property
   Dim mMaxValue As String

   Public Property CumulativePercentage As String
      Get
         Return mCumulativePercentage
      End Get
      Set
         ' The percentage is parsed as a Single whatever IsInteger says, and no range is checked
         ' here, so "95" is stored as 95 in TargetPercentage.
         If (SetProperty(mCumulativePercentage, Value, "CumulativePercentage") AndAlso Me.Ready) Then


            Dim lnValue As Single
            If (Single.TryParse(Me.CumulativePercentage, lnValue)) Then
               Me.Model.TargetPercentage.SetValue(lnValue)
               Me.UpdateCumulativeSummary()
               Me.RemoveError(Me.PercentErrorMessage, "CumulativePercentage")
            Else
               Me.AddError(Me.PercentErrorMessage, "CumulativePercentage")
            End If
         End If
      End Set
   End Property

   Dim mCumulativePercentage As String


   Public Property CumulativeSummary As String
      Get
         Return mCumulativeSummary
      End Get
      Set
         SetProperty(mCumulativeSummary, Value, "CumulativeSummary")
      End Set
   End Property
   Dim mCumulativeSummary As String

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
   ''' Shadows hides a base member of the same name, so code in this class reaches the model through
   ''' this property typed as SpecTargetRangePercent.
   ''' </summary>
   Private Shadows Property Model As SpecTargetRangePercent
   ''' <summary>
   ''' Not read-only, unlike PercentErrorMessage, because UpdateData rewrites it when the parsing
   ''' mode changes.
   ''' </summary>
   Private Property MinValueErrorMessage As String
   Private Property MaxValueErrorMessage As String
   Private ReadOnly Property PercentErrorMessage As String


   Public ReadOnly Property MinComparisons As Collection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))
   Public ReadOnly Property MaxComparisons As Collection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))

   Public Sub New()

      Me._MinComparisons = New Collection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))()
      Me.MinComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.None), Norrilia.Readers.eComparison.None))
      Me.MinComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.GreaterThanOrEqual), Norrilia.Readers.eComparison.GreaterThanOrEqual))
      Me.MinComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.GreaterThan), Norrilia.Readers.eComparison.GreaterThan))

      Me._MaxComparisons = New Collection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))()
      Me.MaxComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.None), Norrilia.Readers.eComparison.None))
      Me.MaxComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.LessThan), Norrilia.Readers.eComparison.LessThan))
      Me.MaxComparisons.Add(New LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)(Comparison.ToString(Norrilia.Readers.eComparison.LessThanOrEqualTo), Norrilia.Readers.eComparison.LessThanOrEqualTo))

      ' Only the percentage message is fixed here. The bound messages are built in UpdateData, so
      ' they stay Nothing until it runs.
      Me._PercentErrorMessage = String.Format(Globalization.CultureInfo.CurrentCulture, Strings.ValidationNumber, Strings.AcceptanceStatus)

   End Sub
   ''' <summary>
   ''' Loads the target with decimal parsing for both bounds.
   ''' </summary>
   Friend Sub UpdateData(ByVal aoTarget As SpecTarget)
      Me.UpdateData(aoTarget, False)
   End Sub
   Friend Sub UpdateData(ByVal aoTarget As SpecTarget, ByVal abIsInteger As Boolean)
      ' TryCast gives Nothing both for a Nothing argument and for any other SpecTarget type, so
      ' either case raises ArgumentNullException before Ready or any bound field is touched.
      Me.Model = TryCast(aoTarget, SpecTargetRangePercent)
      If (Me.Model Is Nothing) Then
         Throw New ArgumentNullException("aoTarget")
      End If

      ' While Ready is False, the setters below only store text and selections; they neither
      ' validate nor write to the model.
      Ready = False

      ' Errors left from the previous target are cleared before their messages change with the
      ' mode.
      Me.RemoveError(Me.MinValueErrorMessage, "MinValue")
      Me.RemoveError(Me.MaxValueErrorMessage, "MaxValue")
      Me.RemoveError(Me.PercentErrorMessage, "CumulativePercentage")

      ' The mode takes effect on later edits, since the loading setters below skip parsing.
      Me.IsInteger = abIsInteger
      If Me.IsInteger Then
         Me.MinValueErrorMessage = String.Format(Globalization.CultureInfo.CurrentCulture, Strings.ValidationWholeNumber, Strings.Minimum)
         Me.MaxValueErrorMessage = String.Format(Globalization.CultureInfo.CurrentCulture, Strings.ValidationWholeNumber, Strings.Maximum)

      Else
         Me.MinValueErrorMessage = String.Format(Globalization.CultureInfo.CurrentCulture, Strings.ValidationNumber, Strings.Minimum)
         Me.MaxValueErrorMessage = String.Format(Globalization.CultureInfo.CurrentCulture, Strings.ValidationNumber, Strings.Maximum)
      End If


      If (Me.Model.MinValue.NumericInfo.HasUnits) Then
         Me.MinValueCaption = Strings.Minimum + Me.Model.MinValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.ShortName)
      Else
         Me.MinValueCaption = Strings.Minimum
      End If


      ' Shown as the model value's own ToString text, which is not parsed again until the user
      ' edits it.
      Me.MinValue = Me.Model.MinValue.ToString()

      ' Finds the list item holding the model's comparison. Each value occurs once in the list, so
      ' SingleOrDefault finds at most one.
      Me.MinComparison = (From item In Me.MinComparisons Where item.Value = Me.Model.MinComparison.GetValue()).SingleOrDefault()

      If (Me.Model.MaxValue.NumericInfo.HasUnits) Then
         Me.MaxValueCaption = Strings.Maximum + Me.Model.MaxValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.ShortName)
      Else
         Me.MaxValueCaption = Strings.Maximum
      End If

      Me.MaxValue = Me.Model.MaxValue.ToString()

      Me.MaxComparison = (From item In Me.MaxComparisons Where item.Value = Me.Model.MaxComparison.GetValue()).SingleOrDefault()

      ' Copied as text like the bounds. Until the user edits it, no percentage error can arise.
      Me.CumulativePercentage = Me.Model.TargetPercentage.ToString()

      ' Built once here, because the setters above did not rebuild it during loading.
      Me.UpdateCumulativeSummary()

      Ready = True

   End Sub

   Private Sub UpdateCumulativeSummary()

      'sets the summary in the textblock on the page
      Me.CumulativeSummary = Me.Model.CreateSummary()

   End Sub

End Class
