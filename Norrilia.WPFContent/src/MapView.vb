' Keeps a project's map view settings in a PropertyCollection, keyed by the eProperty values and
' named by their ToString text. Each getter looks its item up again on every access, so callers
' change a setting by calling SetValue on the returned object. The constructor registers every
' item and then writes the defaults, and Read can overlay stored values from XML afterwards.
' SetFileSource, UpdateMeasurement and UpdateSource write only when the value differs or is still
' None, leaving an existing choice in place.
Option Strict On
Option Explicit On
Option Infer Off

Imports LORDATIX
Imports LORDATIX.Properties
Imports Norrilia.Common
Imports Norrilia.Readers
Imports System.Xml

''' <summary>
''' The properties for the Map View. Included in the Project properties.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class MapView

    Private ReadOnly Property Properties As PropertyCollection

    ''' <summary>
    ''' Members serve both as integer keys and as the item names given to Add. None is 0 and is
    ''' never registered, so the keys run from ZoomLevel at 1 to ProviderKey at 13.
    ''' </summary>
    Private Enum eProperty As Integer
        None = 0

        ZoomLevel
        CenterX
        CenterY
        SelectedMeasurement
        SelectedAlignmentKey
        SelectedFilterGroupKey
        FilteredDataOnly
        ShowLegend
        ShowBaseMap
        SelectedMapViewSource
        SelectedPasses
        SelectedFileKeys
        ProviderKey
    End Enum

    Public ReadOnly Property ZoomLevel As TGInt32
        Get
            Return Properties.ItemAsInt32(eProperty.ZoomLevel)
        End Get
    End Property
    Public ReadOnly Property CenterX As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.CenterX)
        End Get
    End Property
    Public ReadOnly Property CenterY As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.CenterY)
        End Get
    End Property
    ''' <summary>
    ''' Measurement and CoverageType items are registered as typed objects, so their getters use
    ''' ItemAs(Of T) instead of a data-type lookup.
    ''' </summary>
    Public ReadOnly Property SelectedMeasurement As Measurement
        Get
            Return Properties.ItemAs(Of Measurement)(eProperty.SelectedMeasurement)
        End Get
    End Property
    ''' <summary>
    ''' The public name differs from the key: this getter reads the item registered under
    ''' SelectedAlignmentKey.
    ''' </summary>
    Public ReadOnly Property SelectedAlignmentFileKey As TGString
        Get
            Return Properties.ItemAsString(eProperty.SelectedAlignmentKey)
        End Get
    End Property
    Public ReadOnly Property SelectedFilterGroupKey As TGString
        Get
            Return Properties.ItemAsString(eProperty.SelectedFilterGroupKey)
        End Get
    End Property
    Public ReadOnly Property FilteredDataOnly As TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.FilteredDataOnly)
        End Get
    End Property
    Public ReadOnly Property ShowLegend As TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.ShowLegend)
        End Get
    End Property
    Public ReadOnly Property ShowBaseMap As TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.ShowBaseMap)
        End Get
    End Property
    Public ReadOnly Property MapViewSource As CoverageType
        Get
            Return Properties.ItemAs(Of CoverageType)(eProperty.SelectedMapViewSource)
        End Get
    End Property
    Public ReadOnly Property SelectedPasses As TGInt32Array
        Get
            Return Properties.ItemAsInt32Array(eProperty.SelectedPasses)
        End Get
    End Property
    Public ReadOnly Property SelectedFileKeys As TGStringArray
        Get
            Return Properties.ItemAsStringArray(eProperty.SelectedFileKeys)
        End Get
    End Property
    Public ReadOnly Property ProviderKey As TGString
        Get
            Return Properties.ItemAsString(eProperty.ProviderKey)
        End Get
    End Property

    Public Sub New()
        Properties = New PropertyCollection()

        ' Every item has to be registered before the default writes below, because each getter
        ' looks its item up in Properties.
        Properties.Add(CInt(eProperty.ZoomLevel), eProperty.ZoomLevel.ToString, eDataType.Int32)
        Properties.Add(CInt(eProperty.CenterX), eProperty.CenterX.ToString, eDataType.Double)
        Properties.Add(CInt(eProperty.CenterY), eProperty.CenterY.ToString, eDataType.Double)
        Properties.Add(New Measurement(CInt(eProperty.SelectedMeasurement), eProperty.SelectedMeasurement.ToString))
        Properties.Add(New CoverageType(CInt(eProperty.SelectedMapViewSource), eProperty.SelectedMapViewSource.ToString))
        Properties.Add(CInt(eProperty.SelectedAlignmentKey), eProperty.SelectedAlignmentKey.ToString, eDataType.String)
        Properties.Add(CInt(eProperty.SelectedFilterGroupKey), eProperty.SelectedFilterGroupKey.ToString, eDataType.String)
        Properties.Add(CInt(eProperty.FilteredDataOnly), eProperty.FilteredDataOnly.ToString, eDataType.Boolean)
        Properties.Add(CInt(eProperty.ShowLegend), eProperty.ShowLegend.ToString, eDataType.Boolean)
        Properties.Add(CInt(eProperty.ShowBaseMap), eProperty.ShowBaseMap.ToString, eDataType.Boolean)
        Properties.Add(CInt(eProperty.SelectedPasses), eProperty.SelectedPasses.ToString, eDataType.Int32Array)
        Properties.Add(CInt(eProperty.SelectedFileKeys), eProperty.SelectedFileKeys.ToString, eDataType.StringArray)
        Properties.Add(CInt(eProperty.ProviderKey), eProperty.ProviderKey.ToString, eDataType.String)

        ZoomLevel.SetValue(16)
        FilteredDataOnly.SetValue(True)
        ShowBaseMap.SetValue(True)
        ShowLegend.SetValue(True)

        ' NaN marks that no centre has been stored yet; SetCenter replaces both coordinates
        ' together.
        CenterY.SetValue(Double.NaN)
        CenterX.SetValue(Double.NaN)
        ProviderKey.SetValue("BingRestRoadSource")
    End Sub

#Region "  Xml Processing  "

    ''' <summary>
    ''' A Nothing navigator leaves the constructor defaults in place.
    ''' </summary>
    Public Sub Read(aoNavigator As XPath.XPathNavigator)
        If (aoNavigator IsNot Nothing) Then
            PropertiesXmlReader.LoadData(Properties, aoNavigator)
        End If
    End Sub

    Public Sub SetCenter(afX As Double, afY As Double)
        CenterX.SetValue(afX)
        CenterY.SetValue(afY)
    End Sub

    ''' <summary>
    ''' Writes only on change. A non-empty key replaces the list with a one-element array unless the
    ''' first entry already equals it. For example, keys {"A","B"} with "A" stay {"A","B"}, while
    ''' "C" gives {"C"}. An empty key clears the list.
    ''' </summary>
    Public Sub SetFileSource(aiSource As eCoverageType, asFileKey As String)
        If MapViewSource.GetValue() <> aiSource Then
            MapViewSource.SetValue(aiSource)
        End If

        If (asFileKey.IsNotEmpty) Then
            If (SelectedFileKeys.Length = 0) Then
                SelectedFileKeys.SetValues(New String() {asFileKey})
            ElseIf (SelectedFileKeys.GetValue(0) <> asFileKey) Then
                SelectedFileKeys.SetValues(New String() {asFileKey})
            End If
        Else
            If (SelectedFileKeys.Length <> 0) Then
                SelectedFileKeys.Resize(0, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills in a default measurement only while none is selected; a None default is ignored and an
    ''' existing selection is never overwritten.
    ''' </summary>
    Friend Sub UpdateMeasurement(aiDefault As eDataSource)
        If (aiDefault <> eDataSource.None) Then
            Dim lcoMeasurement As Measurement = SelectedMeasurement
            If (lcoMeasurement.GetValue() = eDataSource.None) Then
                lcoMeasurement.SetValue(aiDefault)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same rule for the coverage type: a source already chosen is kept, and a None default changes
    ''' nothing.
    ''' </summary>
    Friend Sub UpdateSource(aiDefault As eCoverageType)
        If (aiDefault <> eCoverageType.None) Then
            If (MapViewSource.GetValue() = eCoverageType.None) Then
                MapViewSource.SetValue(aiDefault)
            End If
        End If
    End Sub

#End Region

End Class
