Imports System.Collections.ObjectModel
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Reports

''' <summary>
''' One tab of a data search's results; Name is the tab caption.
''' </summary>
Public MustInherit Class SearchResult
    Inherits ObservableObject
    Implements IDisposable

    Public ReadOnly Property Name As String

    Protected Sub New(asName As String)
        Name = asName
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

''' <summary>The machine data found around the search point, as a table.</summary>
Public NotInheritable Class SearchResultTable
    Inherits SearchResult

    Public ReadOnly Property Table As DataTable

    Public Sub New(aoTable As DataTable, asName As String)
        MyBase.New(asName)
        Table = aoTable
    End Sub

    Public Overrides Sub Dispose()
        Table?.Dispose()
    End Sub

End Class

''' <summary>The heat-loss curve built from the temperatures found around the search point.</summary>
Public NotInheritable Class SearchResultHeatLoss
    Inherits SearchResult

    Public ReadOnly Property HeatLoss As HeatLossCurveVM

    Public Sub New(aoHeatLoss As HeatLossCurveVM, asName As String)
        MyBase.New(asName)
        HeatLoss = aoHeatLoss
    End Sub

End Class

''' <summary>
''' The spot tests found around the search point: name, type, value and location in the project's
''' display coordinate system (Unit is its distance unit).
''' </summary>
Public NotInheritable Class SearchResultSpotTestsVM
    Inherits SearchResult

    Public ReadOnly Property Unit As eUnit
    Public ReadOnly Property SpotTests As List(Of SearchResultSpotTest)
    Public Property NorthingCaption As String
    Public Property EastingCaption As String

    Public Sub New(asName As String, aeUnit As eUnit, aiCount As Integer)
        MyBase.New(asName)
        Unit = aeUnit
        SpotTests = New List(Of SearchResultSpotTest)(aiCount)
    End Sub

    Public Sub AddSpotTest(aoProject As Project, aoTest As SpotTest)
        Dim loType As SpotTestType = Nothing
        aoProject.SpotTestTypes.Items.TryGetValue(aoTest.TestTypeKey.GetValue(), loType)
        Dim loPoint As ScalarResult = Norrilia.Common.Utils.ConvertLocation(aoTest.X.GetValue(), aoTest.Y.GetValue(), aoProject.SpotTests.SpatialReference, aoProject.DisplaySRS.PrimarySRS)
        Dim ldNorthing As Double = Double.NaN, ldEasting As Double = Double.NaN
        If loPoint.Result = eConversionResult.Success Then
            ldNorthing = loPoint.Y
            ldEasting = loPoint.X
        End If
        SpotTests.Add(New SearchResultSpotTest(aoTest.Name.GetValue(), If(loType?.Name, String.Empty), aoTest.Value.GetValue(), aoTest.Timestamp.GetValue(), ldNorthing, ldEasting))
    End Sub

End Class

''' <summary>One row of SearchResultSpotTestsVM.</summary>
Public NotInheritable Class SearchResultSpotTest
    Public ReadOnly Property Name As String
    Public ReadOnly Property TestType As String
    Public ReadOnly Property Value As Single
    Public ReadOnly Property Timestamp As Date
    Public ReadOnly Property Northing As Double
    Public ReadOnly Property Easting As Double

    Public Sub New(asName As String, asTestType As String, afValue As Single, adTimestamp As Date, adNorthing As Double, adEasting As Double)
        Name = asName
        TestType = asTestType
        Value = afValue
        Timestamp = adTimestamp
        Northing = adNorthing
        Easting = adEasting
    End Sub
End Class
