' Holds a read-only snapshot of one sublot's transverse semivariogram results for reporting,
' copying measured values out of the result object and turning each category key into its display
' name through the matching specification list.
Imports Norrilia.Common

Public NotInheritable Class SublotTsi

    Public ReadOnly Property FilterGroupName As String = ""
    Public ReadOnly Property OperationFilterName As String = ""
    Public ReadOnly Property StartDistance As Single
    Public ReadOnly Property SublotLength As Single
    Public ReadOnly Property StandardDeviation As Single
    Public ReadOnly Property StandardDeviationCategory As String = ""
    Public ReadOnly Property Tsvi As Single
    Public ReadOnly Property TsviCategory As String = ""
    Public ReadOnly Property Tsi As Single
    Public ReadOnly Property TsiCategory As String = ""
    Public ReadOnly Property PriceAdjustment As Double

    ''' <summary>
    ''' Every value is copied once here, so later changes to aoSublot or aoSpec do not reach this
    ''' object.
    ''' </summary>
    Public Sub New(asGroupName As String, asOperationName As String, aoSublot As TransverseSvgResult, aoSpec As SpecTargetSemivariogram)
        Me._FilterGroupName = asGroupName
        Me._OperationFilterName = asOperationName
        Me._StartDistance = aoSublot.StartDistance.GetValue()
        Me._SublotLength = aoSublot.Length.GetValue()
        Me._StandardDeviation = aoSublot.SampleStandardDeviation.GetValue()
        ' Stores the category's name, not its key; the Tsvi and Tsi categories below use the same
        ' lookup through their own specification lists.
        Me._StandardDeviationCategory = aoSpec.StdDevSpecification.ItemByKey(aoSublot.StdDevCategoryKey.GetValue()).Name.GetValue()
        Me._Tsvi = aoSublot.Tsvi.GetValue()
        Me._TsviCategory = aoSpec.TsvSpecification.ItemByKey(aoSublot.TsvCategoryKey.GetValue()).Name.GetValue()
        Me._Tsi = aoSublot.Tsi.GetValue()
        Me._TsiCategory = aoSpec.TsiSpecification.ItemByKey(aoSublot.TsiCategoryKey.GetValue()).Name.GetValue()
        ' Read directly rather than through GetValue, unlike the other sublot values.
        Me._PriceAdjustment = aoSublot.PriceAdjustment
    End Sub

End Class
