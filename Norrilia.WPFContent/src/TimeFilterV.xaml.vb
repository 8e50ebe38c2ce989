' Edits a time filter for one machine: the user chooses a filter type, then either one specific
' date or a start and stop range, each end of which can be switched on. The constructor builds the
' list of five filter types and calls Refresh, which copies the filter model and the machine's
' earliest and latest timestamps into the view-model while Loading is set, so no setter writes
' back or validates. The chosen type decides which of the date or range panels is visible. Outside
' Refresh, start and stop dates are checked against MinDate and MaxDate, and only dates inside
' those bounds reach the model.
Imports System.Windows
Imports LORDATIX

Public Class TimeFilterV

End Class

Public NotInheritable Class TimeFilterVM
    Inherits FilterItemVM

#Region "Properties"

#Region "Storage"
    Public ReadOnly Property TimeFilterTypes As ObjectModel.Collection(Of UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource))

#End Region
#Region "Properties"
    Private mSelectedFilterType As UI.Win.CheckableItemWPF(Of Norrilia.Common.eTimeFilterSource)
    Public Property SelectedFilterType As UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource)
        Get
            Return mSelectedFilterType
        End Get
        Set(value As UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource))
            ' Runs only when [Set] returns True: None hides both panels, Range and ExcludeRange
            ' show the range panel, and SpecificDate and ExcludeDate show the single-date panel;
            ' visibility is updated during Refresh too, while the model is written only outside
            ' it.
            If [Set](mSelectedFilterType, value) Then
                Select Case Me.SelectedFilterType.Value
                    Case Common.eTimeFilterSource.None
                        Me.SpecificDateVisibility = Visibility.Collapsed
                        Me.RangeVisibility = Visibility.Collapsed
                    Case Common.eTimeFilterSource.Range,
                         Common.eTimeFilterSource.ExcludeRange
                        Me.SpecificDateVisibility = Visibility.Collapsed
                        Me.RangeVisibility = Visibility.Visible
                    Case Common.eTimeFilterSource.SpecificDate,
                         Common.eTimeFilterSource.ExcludeDate
                        Me.SpecificDateVisibility = Visibility.Visible
                        Me.RangeVisibility = Visibility.Collapsed
                End Select
                If Not Me.Loading Then FilterModel.Source.SetValue(Me.SelectedFilterType.Value)
            End If
        End Set
    End Property
    Private mSpecificDateVisibility As Visibility
    Public Property SpecificDateVisibility As Visibility
        Get
            Return mSpecificDateVisibility
        End Get
        Set(value As Visibility)
            [Set](mSpecificDateVisibility, value)
        End Set
    End Property
    ''' <summary>
    ''' Written to FilterModel.SpecificValue with no bounds check, unlike StartDate and StopDate.
    ''' </summary>
    Private mSpecificDate As DateTime
    Public Property SpecificDate As Date
        Get
            Return mSpecificDate
        End Get
        Set(value As Date)
            If [Set](mSpecificDate, value) AndAlso Not Me.Loading Then
                FilterModel.SpecificValue.SetValue(Me.SpecificDate)
            End If
        End Set
    End Property
    Private mRangeVisibility As Visibility
    Public Property RangeVisibility As Visibility
        Get
            Return mRangeVisibility
        End Get
        Set(value As Visibility)
            [Set](mRangeVisibility, value)
        End Set
    End Property
    Private mUseStartDate As Boolean
    Public Property UseStartDate As Boolean
        Get
            Return mUseStartDate
        End Get
        Set(value As Boolean)
            If [Set](mUseStartDate, value) AndAlso Not Me.Loading Then
                FilterModel.UseMinValue.SetValue(Me.UseStartDate)
            End If
        End Set
    End Property
    Private mStartDate As DateTime = DateTime.MinValue
    Public Property StartDate As Date
        Get
            Return mStartDate
        End Get
        Set(value As Date)
            If [Set](mStartDate, value) AndAlso Not Me.Loading Then
                ' A start before MinDate or after MaxDate stays on screen as a validation error and
                ' is not written to the model.
                If Me.StartDate < MinDate Then
                    ' The message for the other bound is removed first, so a date that moves from
                    ' one side of the range to the other shows only the current error.
                    RemoveError($"Start date is greater than {MaxDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StartDate))
                    AddError($"Start date is less than {MinDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StartDate))
                ElseIf Me.StartDate > MaxDate Then
                    RemoveError($"Start date is less than {MinDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StartDate))
                    AddError($"Start date is greater than {MaxDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StartDate))
                Else
                    ' RemoveError gets the same text that AddError built, so each pair of messages
                    ' must stay identical for the error to clear.
                    RemoveError($"Start date is less than {MinDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StartDate))
                    RemoveError($"Start date is greater than {MaxDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StartDate))
                    ' Reached only when the start lies within MinDate to MaxDate inclusive; for
                    ' example a start equal to MaxDate passes both checks and is saved, while one
                    ' a day later adds the greater-than error and the model keeps its previous
                    ' start.
                    FilterModel.MinValue.SetValue(value)
                End If
            End If
        End Set
    End Property
    Private mUseStopDate As Boolean
    Public Property UseStopDate As Boolean
        Get
            Return mUseStopDate
        End Get
        Set(value As Boolean)
            If [Set](mUseStopDate, value) AndAlso Not Me.Loading Then
                FilterModel.UseMaxValue.SetValue(Me.UseStopDate)
            End If
        End Set
    End Property
    Private mStopDate As Date = DateTime.MaxValue
    Public Property StopDate As Date
        Get
            Return mStopDate
        End Get
        Set(value As Date)
            If [Set](mStopDate, value) AndAlso Not Me.Loading Then
                ' Mirrors StartDate: a stop after MaxDate or before MinDate is reported and not
                ' saved.
                If Me.StopDate > MaxDate Then
                    ' Same swap as StartDate: the opposite message is cleared before the current
                    ' one is added.
                    RemoveError($"Stop date is less than {MinDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StopDate))
                    AddError($"Stop date is greater than {MaxDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StopDate))
                ElseIf Me.StopDate < MinDate Then
                    RemoveError($"Stop date is greater than {MaxDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StopDate))
                    AddError($"Stop date is less than {MinDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StopDate))
                Else
                    RemoveError($"Stop date is greater than {MaxDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StopDate))
                    RemoveError($"Stop date is less than {MinDate.ToString(Globalization.CultureInfo.CurrentCulture)}", NameOf(StopDate))
                    ' Saved only when the stop lies between MinDate and MaxDate inclusive.
                    FilterModel.MaxValue.SetValue(value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' MinDate and MaxDate bound StartDate and StopDate; they begin at the full Date range, so
    ''' until Refresh assigns the machine's timestamps no start or stop is rejected.
    ''' </summary>
    Private mMinDate As Date = DateTime.MinValue
    Public Property MinDate As Date
        Get
            Return mMinDate
        End Get
        Set(value As Date)
            [Set](mMinDate, value)
        End Set
    End Property
    Private mMaxDate As Date = DateTime.MaxValue
    Public Property MaxDate As Date
        Get
            Return mMaxDate
        End Get
        Set(value As Date)
            [Set](mMaxDate, value)
        End Set
    End Property

    ''' <summary>
    ''' Bounds for the single-date choice, which Refresh takes from the date part of the machine's
    ''' timestamps; the code here only stores them.
    ''' </summary>
    Private mSpecificMinDate As Date = DateTime.MinValue
    Public Property SpecificMinDate As Date
        Get
            Return mSpecificMinDate
        End Get
        Set(value As Date)
            [Set](mSpecificMinDate, value)
        End Set
    End Property

    Private mSpecificMaxDate As Date = DateTime.MaxValue
    Public Property SpecificMaxDate As Date
        Get
            Return mSpecificMaxDate
        End Get
        Set(value As Date)
            [Set](mSpecificMaxDate, value)
        End Set
    End Property

    ''' <summary>
    ''' Default pattern, replaced in the constructor by Common.Utils.CreateDateTimeFormatString.
    ''' </summary>
    Private _TimestampFormatString As String = "MMM dd, yyyy h:mm tt"
    Public ReadOnly Property TimestampFormatString As String
        Get
            Return _TimestampFormatString
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Guard flag raised by Refresh so the setters update visibility but neither validate nor write
    ''' to FilterModel.
    ''' </summary>
    Private _Loading As Boolean
    Private Property Loading As Boolean
        Get
            Return _Loading
        End Get
        Set(value As Boolean)
            _Loading = value
        End Set
    End Property

    Private ReadOnly Property FilterModel As Common.TimeFilter
    Private ReadOnly Property Machine As Norrilia.Common.MachineProject

#End Region

#Region "Constructors"

    Public Sub New(ByVal aoFilter As Object, ByVal aoMachine As Norrilia.Common.MachineProject)

        _TimestampFormatString = Common.Utils.CreateDateTimeFormatString()

        ' DirectCast throws InvalidCastException unless the object is a Common.TimeFilter.
        Me._FilterModel = DirectCast(aoFilter, Common.TimeFilter)
        Me._TimeFilterTypes = New ObjectModel.Collection(Of UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource))

        Me.TimeFilterTypes.Add(New UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource)(Common.TimeFilterSource.ToString(Common.eTimeFilterSource.None), Common.eTimeFilterSource.None))
        Me.TimeFilterTypes.Add(New UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource)(Common.TimeFilterSource.ToString(Common.eTimeFilterSource.SpecificDate), Common.eTimeFilterSource.SpecificDate))
        Me.TimeFilterTypes.Add(New UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource)(Common.TimeFilterSource.ToString(Common.eTimeFilterSource.Range), Common.eTimeFilterSource.Range))
        Me.TimeFilterTypes.Add(New UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource)(Common.TimeFilterSource.ToString(Common.eTimeFilterSource.ExcludeDate), Common.eTimeFilterSource.ExcludeDate))
        Me.TimeFilterTypes.Add(New UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource)(Common.TimeFilterSource.ToString(Common.eTimeFilterSource.ExcludeRange), Common.eTimeFilterSource.ExcludeRange))

        ' Machine must be set before Refresh, which reads its timestamps.
        Me._Machine = aoMachine
        Me.Refresh()


    End Sub

#End Region

#Region "Functions"

    Public Overrides Sub Clear()
        'Shouldn't be clearing defines
    End Sub
    Public Overrides Sub Refresh()
        Me.Loading = True

        ' Each type appears once in TimeFilterTypes, so SingleOrDefault finds at most one match
        ' for the stored source.
        Me.SelectedFilterType = Me.TimeFilterTypes.SingleOrDefault(Function(item As UI.Win.CheckableItemWPF(Of Common.eTimeFilterSource)) item.Value = Me.FilterModel.Source.GetValue)

        SpecificMinDate = Machine.MinTimestamp.GetValue.Date
        SpecificMaxDate = Machine.MaxTimestamp.GetValue.Date
        Me.SpecificDate = FilterModel.SpecificValue.GetValue
        Me.UseStartDate = FilterModel.UseMinValue.GetValue
        ' StartDate and StopDate are loaded before MinDate and MaxDate, but with Loading set their
        ' range checks are skipped, so this order rejects nothing.
        Me.StartDate = FilterModel.MinValue.GetValue
        Me.UseStopDate = FilterModel.UseMaxValue.GetValue
        Me.StopDate = FilterModel.MaxValue.GetValue

        Me.MinDate = Machine.MinTimestamp.GetValue
        Me.MaxDate = Machine.MaxTimestamp.GetValue

        Me.Loading = False

        ' With Loading now False, an out-of-range date goes through the normal setter when [Set]
        ' returns True: for example a stored start earlier than the machine's first timestamp
        ' becomes MinDate, passes the check, clears both errors and is written to
        ' FilterModel.MinValue.
        If Me.StartDate < MinDate OrElse Me.StartDate > MaxDate Then Me.StartDate = MinDate
        ' Likewise a stored stop outside the bounds becomes MaxDate and is saved through
        ' FilterModel.MaxValue.
        If Me.StopDate > MaxDate OrElse Me.StopDate < MinDate Then Me.StopDate = MaxDate

    End Sub

#End Region

End Class
