' Presents one numeric filter parameter as a lower and an upper bound, each made of a comparison
' choice and a value typed as text. The constructor builds the two fixed comparison lists and then
' calls Refresh, which copies the model's comparisons, values and unit labels into the view-model
' while Loading is set. While Loading is True the setters still update MinEnabled and MaxEnabled
' but skip writing to the model; after that, each user change goes straight back to the matching
' field of FilterModel. Clear leaves the model untouched.
Imports LORDATIX

Public Class NumericFilterV

End Class

Public NotInheritable Class NumericFilterVM
    Inherits FilterItemVM
#Region "Properties"
#Region "Storage"

    ''' <summary>
    ''' Guard flag that Refresh raises around its copy from the model, so the setters below do not
    ''' write the same values back into FilterModel.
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

    Private ReadOnly Property FilterModel As Common.FilterParameterSingle


    ''' <summary>
    ''' Fixed choice lists for the lower and upper bound; each list holds a given comparison once,
    ''' so the SingleOrDefault lookups in Refresh find at most one entry.
    ''' </summary>
    Public ReadOnly Property MinComparisons As ObjectModel.Collection(Of UI.Win.ListItem(Of Readers.eComparison))
    Public ReadOnly Property MaxComparisons As ObjectModel.Collection(Of UI.Win.ListItem(Of Readers.eComparison))

#End Region
#Region "Properties"
    Private mSelectedMinComparison As UI.Win.ListItem(Of Readers.eComparison)
    Public Property SelectedMinComparison As UI.Win.ListItem(Of Readers.eComparison)
        Get
            Return mSelectedMinComparison
        End Get
        Set(value As UI.Win.ListItem(Of Readers.eComparison))
            ' The rest runs only when [Set] returns True; choosing None disables the matching
            ' value box and any other comparison enables it, and this also happens during Refresh
            ' so the loaded state shows correctly.
            If [Set](mSelectedMinComparison, value) Then
                If Me.SelectedMinComparison.Value = Readers.eComparison.None Then
                    Me.MinEnabled = False
                Else
                    Me.MinEnabled = True
                End If

                ' Written to the model only for user edits, never while Refresh holds Loading.
                If Not Me.Loading Then FilterModel.MinComparison.SetValue(Me.SelectedMinComparison.Value)
            End If
        End Set
    End Property
    Private mSelectedMaxComparison As UI.Win.ListItem(Of Readers.eComparison)
    Public Property SelectedMaxComparison As UI.Win.ListItem(Of Readers.eComparison)
        Get
            Return mSelectedMaxComparison
        End Get
        Set(value As UI.Win.ListItem(Of Readers.eComparison))
            ' Same rule as the lower bound: None turns MaxEnabled off, and the model is written
            ' only outside Refresh.
            If [Set](mSelectedMaxComparison, value) Then
                If Me.SelectedMaxComparison.Value = Readers.eComparison.None Then
                    Me.MaxEnabled = False
                Else
                    Me.MaxEnabled = True
                End If

                If Not Me.Loading Then FilterModel.MaxComparison.SetValue(Me.SelectedMaxComparison.Value)
            End If
        End Set
    End Property


    Private mMinEnabled As Boolean
    Public Property MinEnabled As Boolean
        Get
            Return mMinEnabled
        End Get
        Set(value As Boolean)
            [Set](mMinEnabled, value)
        End Set
    End Property
    Private mMinValue As String
    Public Property MinValue As String
        Get
            Return mMinValue
        End Get
        Set(value As String)
            Dim ldValue As Single
            ' The text is kept as typed, but the model only receives it when Single.TryParse
            ' succeeds with the current culture; for example "12.5" writes 12.5, while "abc" or an
            ' empty box leaves FilterModel.MinValue unchanged.
            If [Set](mMinValue, value) AndAlso Not Me.Loading AndAlso Single.TryParse(Me.MinValue, ldValue) Then
                FilterModel.MinValue.SetValue(ldValue)
            End If
        End Set
    End Property
    Private mMaxEnabled As Boolean
    Public Property MaxEnabled As Boolean
        Get
            Return mMaxEnabled
        End Get
        Set(value As Boolean)
            [Set](mMaxEnabled, value)
        End Set
    End Property
    Private mMaxValue As String
    Public Property MaxValue As String
        Get
            Return mMaxValue
        End Get
        Set(value As String)
            Dim ldValue As Single
            ' Parsed and written like MinValue; unparsable text stays in MaxValue without reaching
            ' FilterModel.MaxValue.
            If [Set](mMaxValue, value) AndAlso Not Me.Loading AndAlso Single.TryParse(Me.MaxValue, ldValue) Then
                FilterModel.MaxValue.SetValue(ldValue)
            End If
        End Set
    End Property
    Private mMinLabel As String
    Public Property MinLabel As String
        Get
            Return mMinLabel
        End Get
        Private Set(value As String)
            [Set](mMinLabel, value)
        End Set
    End Property
    Private mMaxLabel As String
    Public Property MaxLabel As String
        Get
            Return mMaxLabel
        End Get
        Private Set(value As String)
            [Set](mMaxLabel, value)
        End Set
    End Property

#End Region
#Region "Constructors"
    Public Sub New(ByVal aoFilter As Object)
        ' DirectCast throws InvalidCastException if the object is not a
        ' Common.FilterParameterSingle, so callers must pass that type.
        Me._FilterModel = DirectCast(aoFilter, Common.FilterParameterSingle)
        ' The upper-bound list offers only less-than comparisons and the lower-bound list only
        ' greater-than ones, each led by None.
        Me._MaxComparisons = New ObjectModel.Collection(Of UI.Win.ListItem(Of Readers.eComparison))
        Me.MaxComparisons.Add(New UI.Win.ListItem(Of Readers.eComparison)(Common.Comparison.ToString(Readers.eComparison.None), Readers.eComparison.None))
        Me.MaxComparisons.Add(New UI.Win.ListItem(Of Readers.eComparison)(Common.Comparison.ToString(Readers.eComparison.LessThanOrEqual), Readers.eComparison.LessThanOrEqual))
        Me.MaxComparisons.Add(New UI.Win.ListItem(Of Readers.eComparison)(Common.Comparison.ToString(Readers.eComparison.Lt), Readers.eComparison.Lt))
        Me._MinComparisons = New ObjectModel.Collection(Of UI.Win.ListItem(Of Readers.eComparison))
        Me.MinComparisons.Add(New UI.Win.ListItem(Of Readers.eComparison)(Common.Comparison.ToString(Readers.eComparison.None), Readers.eComparison.None))
        Me.MinComparisons.Add(New UI.Win.ListItem(Of Readers.eComparison)(Common.Comparison.ToString(Readers.eComparison.GreaterThanOrEqual), Readers.eComparison.GreaterThanOrEqual))
        Me.MinComparisons.Add(New UI.Win.ListItem(Of Readers.eComparison)(Common.Comparison.ToString(Readers.eComparison.Gt), Readers.eComparison.Gt))
        ' Refresh runs last because it searches both lists and reads FilterModel, which must
        ' already be set.
        Me.Refresh()
    End Sub
#End Region
#End Region
#Region "Functions"
    Public Overrides Sub Clear()
        'Shouldn't be clearing defines
    End Sub
    Public Overrides Sub Refresh()
        Me.Loading = True
        Me.MinLabel = Languages.Strings.Minimum
        ' The unit abbreviation is appended directly after the label text, and only when the value
        ' carries units.
        If FilterModel.MinValue.NumericInfo.HasUnits Then Me.MinLabel &= FilterModel.MinValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.FullAbbreviation)
        Me.MaxLabel = Languages.Strings.Maximum
        If FilterModel.MaxValue.NumericInfo.HasUnits Then Me.MaxLabel &= FilterModel.MaxValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.FullAbbreviation)
        Me.SelectedMinComparison = Me.MinComparisons.SingleOrDefault(Function(item As UI.Win.ListItem(Of Readers.eComparison)) item.Value = FilterModel.MinComparison.GetValue)
        ' The stored Single is shown with the "f" format and the DisplayFormat provider, so the
        ' digits after the point follow that provider.
        Me.MinValue = FilterModel.MinValue.GetValue.ToString("f", FilterModel.MinValue.NumericInfo.DisplayFormat)
        Me.SelectedMaxComparison = Me.MaxComparisons.SingleOrDefault(Function(item As UI.Win.ListItem(Of Readers.eComparison)) item.Value = FilterModel.MaxComparison.GetValue)
        Me.MaxValue = FilterModel.MaxValue.GetValue.ToString("f", FilterModel.MaxValue.NumericInfo.DisplayFormat)
        Me.Loading = False
    End Sub
#End Region

End Class
