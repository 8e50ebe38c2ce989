' Describes a distance range filter, held as typed properties: an optional lower and upper bound
' in meters, plus an Exclusion flag that inverts the test. Filtering is not done here. Instead,
' the filter is wrapped in a one-item DistanceFilterCollection, so a single filter and a
' collection share the same bound and exclusion logic. ToString builds a localized label from
' whichever bounds are switched on. Matches compares only the settings that take part in
' filtering.
Option Strict On
Option Explicit On

Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports System.Xml.XPath
Imports System.Text
Imports Norrilia.Languages

Public NotInheritable Class DistanceFilter
    Inherits FilterBase
#Region "Enums"
    ''' <summary>
    ''' Keys for the Properties collection; None is 0, and no property is registered under it.
    ''' </summary>
    Private Enum eProperty
        None = 0
        UseMinValue = 1
        UseMaxValue
        MinValue
        MaxValue
        Exclusion
        IsApplicable
        Name
        IsSelected
        Variable
    End Enum
#End Region


#Region "Properties"
    Public ReadOnly Property Exclusion As TGBoolean
        Get
            Return Me.Properties.ItemAsBoolean(eProperty.Exclusion)
        End Get
    End Property

    Public ReadOnly Property UseMinValue() As TGBoolean
        Get
            Return Me.Properties.ItemAsBoolean(eProperty.UseMinValue)
        End Get
    End Property

    Public ReadOnly Property UseMaxValue() As TGBoolean
        Get
            Return Me.Properties.ItemAsBoolean(eProperty.UseMaxValue)
        End Get
    End Property

    Public ReadOnly Property MinValue() As TGSingle
        Get
            Return Me.Properties.ItemAsSingle(eProperty.MinValue)
        End Get
    End Property

    Public ReadOnly Property MaxValue() As TGSingle
        Get
            Return Me.Properties.ItemAsSingle(eProperty.MaxValue)
        End Get
    End Property


    Public Overrides ReadOnly Property Variable() As FilterVariable
        Get
            Return Me.Properties.ItemAs(Of FilterVariable)(eProperty.Variable)
        End Get
    End Property

    Public Overrides ReadOnly Property IsApplicable() As TGBoolean
        Get
            Return Me.Properties.ItemAsBoolean(eProperty.IsApplicable)
        End Get
    End Property

    ''' <summary>
    ''' The filter counts as configured when at least one bound is switched on; Exclusion on its own
    ''' does not count.
    ''' </summary>
    Public Overrides ReadOnly Property IsConfigured() As Boolean
        Get
            Return (Me.UseMaxValue.GetValue() OrElse Me.UseMinValue.GetValue())
        End Get
    End Property

    Public Overrides ReadOnly Property IsSelected() As TGBoolean
        Get
            Return Me.Properties.ItemAsBoolean(eProperty.IsSelected)
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As TGString
        Get
            Return Me.Properties.ItemAsString(eProperty.Name)
        End Get
    End Property


#End Region


#Region "Functions"

    Public Sub New()
        Me.Properties.AllowNotifications = False

        Me.Properties.Add(eProperty.UseMinValue, "UseMinValue", eDataType.Boolean)
        Me.Properties.Add(eProperty.UseMaxValue, "UseMaxValue", eDataType.Boolean)
        Me.Properties.Add(eProperty.MinValue, "MinValue", eDataType.Single)
        Me.Properties.Add(eProperty.MaxValue, "MaxValue", eDataType.Single)

        Me.Properties.Add(eProperty.Exclusion, "Exclusion", eDataType.Boolean)
        Me.Properties.Add(eProperty.IsApplicable, "IsApplicable", eDataType.Boolean)
        Me.Properties.Add(eProperty.Name, "Name", eDataType.String)
        Me.Properties.Add(eProperty.IsSelected, "IsSelected", eDataType.Boolean)
        Me.Properties.Add(New FilterVariable(eProperty.Variable, "Variable"))
        ' Both bounds start in meters; the collection converts them to the unit of the distance
        ' data when it filters.
        Me.MinValue.SetUnit(eUnit.Meters, False)
        Me.MaxValue.SetUnit(eUnit.Meters, False)
        Me.Variable.SetValue(eFilterVariable.Distance)
    End Sub

    Friend Overrides Function Copy(abUseNewKeys As Boolean) As FilterBase

        Dim loCopy As New DistanceFilter()

        Me.CopyTo(loCopy, abUseNewKeys)

        Return loCopy

    End Function

    ''' <summary>
    ''' Describes only the enabled bounds with their unit symbol. It returns an empty string when
    ''' neither bound is used, and Exclusion is not shown.
    ''' </summary>
    ''' <summary>
    ''' Applies this filter alone, the way DistanceFilterCollection applies each of its filters.
    ''' </summary>
    Friend Overrides Function Filter(aoView As MachineDataView, aoMatchedIndexes As LORDATIX.Collections.FixedList(Of Integer), aoFilterInputs As FilterInputs) As Boolean
        ' With neither bound switched on, the collection's Filter leaves aoMatchedIndexes empty.
        Dim loSingle As New DistanceFilterCollection()
        loSingle.Add(Me)
        Return loSingle.Filter(aoView, aoMatchedIndexes, aoFilterInputs)
    End Function

    ''' <summary>
    ''' With both bounds on, the label is the minimum with its unit symbol, then the localized "to"
    ''' word, then the maximum with its symbol. With only one bound on, the localized min or max
    ''' word comes before that value.
    ''' </summary>
    Public Overrides Function ToString() As String

        Dim lsName As New StringBuilder

        If Me.UseMinValue.GetValue AndAlso Me.UseMaxValue.GetValue Then
            lsName.Append(Me.MinValue.ToString & Me.MinValue.NumericInfo.Unit.ToString(UnitFormat.Symbol))
            lsName.Append(" " & Strings.DistanceFilterTo & " ")
            lsName.Append(Me.MaxValue.ToString & Me.MaxValue.NumericInfo.Unit.ToString(UnitFormat.Symbol))
        ElseIf Me.UseMinValue.GetValue() Then
            lsName.Append(Strings.DistanceFilterMin & " ")
            lsName.Append(Me.MinValue.ToString() & Me.MinValue.NumericInfo.Unit.ToString(UnitFormat.Symbol))
        ElseIf Me.UseMaxValue.GetValue() Then
            lsName.Append(Strings.DistanceFilterMax & " ")
            lsName.Append(Me.MaxValue.ToString & Me.MaxValue.NumericInfo.Unit.ToString(UnitFormat.Symbol))
        End If

        Return lsName.ToString()

    End Function

    ''' <summary>
    ''' Exclusion and both use flags must agree, but a bound value is compared only when this filter
    ''' uses it, so a disabled bound may differ. Name, selection and applicability are ignored. A
    ''' non-null argument of another type makes CType throw InvalidCastException.
    ''' </summary>
    Friend Overrides Function Matches(ByVal aoComparison As FilterBase) As Boolean

        If aoComparison Is Nothing Then Return False

        Dim loComparison As DistanceFilter = CType(aoComparison, DistanceFilter)

        If Not Me.Exclusion.ValueMatches(loComparison.Exclusion) Then Return False
        If Not Me.UseMinValue.ValueMatches(loComparison.UseMinValue) Then Return False
        If Me.UseMinValue.GetValue AndAlso Not Me.MinValue.ValueMatches(loComparison.MinValue) Then Return False

        If Not Me.UseMaxValue.ValueMatches(loComparison.UseMaxValue) Then Return False
        If Me.UseMaxValue.GetValue AndAlso Not Me.MaxValue.ValueMatches(loComparison.MaxValue) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' No rule is checked here; the filter is always marked valid, even when neither bound is used.
    ''' </summary>
    Protected Overrides Sub Validate()
        Me.IsValid = True
    End Sub

#End Region

End Class
