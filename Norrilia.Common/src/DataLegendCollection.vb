' Holds the colour legends used to draw measurement data, one DataLegend per key made of the
' machine category and the measurement as decimal enum values joined by a pipe. The constructor
' seeds default legends for the Barrel, RegularBreaker and RipRap categories through
' CreateDefaultLegend; any other category starts empty. LoadFromFile and the navigator Read then
' lay saved XML over those existing legends, matching by key and converting older file versions,
' while Save writes the version 6 format that Read accepts. Every insertion goes through
' AddLegend, which hooks the legend's Changed event so edits surface as ItemChanged, and Items is
' a read-only live view over the same dictionary.
Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Xml
Imports LORDATIX.Units
Imports Norrilia.Readers

Public NotInheritable Class DataLegendCollection
#Region " Private Variables "
    ''' <summary>
    ''' Backing store keyed by legend key, in the "category|measurement" form built by
    ''' CreateLegendKey. Its instance is never replaced, because Items wraps it;
    ''' Read(DataLegendCollection) empties it with Clear instead of assigning a new dictionary.
    ''' </summary>
    Private _InternalLegends As New Dictionary(Of String, DataLegend)

#End Region 'Variables

#Region "Properties"
    Private ReadOnly Property InternalLegends As Dictionary(Of String, DataLegend)
        Get
            Return _InternalLegends
        End Get
    End Property

    ''' <summary>
    ''' Live read-only wrapper over InternalLegends, so later adds and clears show through it. The
    ''' initializer reads InternalLegends, so it relies on _InternalLegends being declared and
    ''' initialized first; if the order were swapped, the wrapper would be built over Nothing and
    ''' construction would throw.
    ''' </summary>
    Public ReadOnly Property Items As New ReadOnlyDictionary(Of String, DataLegend)(InternalLegends)

    ''' <summary>
    ''' Get the legend matching the provided data source (measurement) type
    ''' </summary>
    ''' <param name="aiType">Data Source (Measurement)</param>
    ''' <returns>Legend or Nothing if no matching legend is returned</returns>
    Default Public ReadOnly Property ItemByType(aiType As eDataSource) As DataLegend
        Get
            ' Linear scan that parses each key's measurement part, so the cost grows with the
            ' number of legends. The first legend whose measurement matches wins, in dictionary
            ' enumeration order. The category part of the key is ignored.
            For Each leg In Items.Values
                If KeyToMeasurement(leg.Key) = aiType Then Return leg
            Next
            Return Nothing
        End Get
    End Property


#End Region 'Properties

#Region "Events"
    ''' <summary>
    ''' Handler attached to each legend's Changed event by AddLegend; it re-raises the change on the
    ''' collection with the legend key, so listeners need only one subscription.
    ''' </summary>
    Private Sub Legend_ItemChanged(asKey As String)
        RaiseEvent ItemChanged(asKey)
    End Sub

    ''' <summary>
    ''' Raised for edits made to a legend held here, forwarded through Legend_ItemChanged.
    ''' </summary>
    Public Event ItemChanged(asKey As String)
    ''' <summary>
    ''' Raised only by Read(DataLegendCollection), once, after the whole set of legends has been
    ''' replaced.
    ''' </summary>
    Public Event CollectionChanged()

#End Region 'Events

#Region "Methods"

    ''' <summary>
    ''' Builds the default legend set for one machine category, and each key is built and styled the
    ''' same way as CreateDefaultLegend would for that pair. AddLegend uses Dictionary.Add, so
    ''' listing the same measurement twice within one category would throw on the duplicate key. The
    ''' keys seeded here are the only ones the XML Read can update; saved legends whose keys are not
    ''' seeded are skipped.
    ''' </summary>
    Public Sub New(aiMachine As eMachineCategory)
        Dim legendKey As String

        ' A category matching none of the three branches falls through, leaving the collection
        ' empty. ItemByType then returns Nothing for every measurement.
        If aiMachine = eMachineCategory.Barrel Then
            legendKey = CreateLegendKey(aiMachine, eDataSource.GpsX)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.GpsY)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.GpsZ)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.RmvPass)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.Speed)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.RmvFour)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            ' The measurements added from here through IcmvMDPCombination2 are the ones Read
            ' expects for DataSourceType.IcmvPercentChangeSources when it fans out an IcmvMdp
            ' legend. Any source in that set that is not seeded here for Barrel makes Items(lsKey)
            ' fail in Read.
            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPCaterpillar)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPLeica)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPTopcon)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPTrimble)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPAncona)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPCCV)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPVolvo)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPCombination)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.IcmvMDPCombination2)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.CCVCompaction)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.LmvFFT)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.RmvGPSChange)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.LmvSpectrogram)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.LmvTimeSeries)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.MdpIcmvChange)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.HammerFrequency)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.ValueFromReference)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.CCVBench)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.VibrationRMVBand1)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.ConstantCategory1)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.RmvMAS)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.VibrationRMVBand3)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.AmplitudeObermayerBand2)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.AmplitudeObermayerBand3)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.MovingObjects)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.ConstantCategory2)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.ConstantCategory3)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.GapSpeedVariationIcmv)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.VibrationRMVRAW)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.VibrationRMVBand2)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.AmplitudeObermayerBand1)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.OmegadPOT)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.CmvValidity)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.AmplitudeObermayer)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.Rdv)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

        ElseIf aiMachine = eMachineCategory.RegularBreaker Then
            ' RegularBreaker gets only these three legends. Its GpsX legend takes the percent
            ' scale from CreateDefaultLegend, not the degree scale used by other categories.
            legendKey = CreateLegendKey(aiMachine, eDataSource.GpsX)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.Rdv)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.Speed)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))
        ElseIf aiMachine = eMachineCategory.RipRap Then
            ' The two section measurements and the three that follow have styling only in the
            ' RipRap block of CreateDefaultLegend.
            legendKey = CreateLegendKey(aiMachine, eDataSource.GpsXSection)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.GpsYSection)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.TotalRoundsPerPosition)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.RoundsNbValidityRatio)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.EvenPasses)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            ' GpsX and Rdv are shared with the other categories. GpsX for RipRap falls into the
            ' degree branch of CreateDefaultLegend.
            legendKey = CreateLegendKey(aiMachine, eDataSource.GpsX)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

            legendKey = CreateLegendKey(aiMachine, eDataSource.Rdv)
            AddLegend(CreateDefaultLegend(asKey:=legendKey))

        End If
    End Sub

    ''' <summary>
    ''' Parses the category and measurement back out of the key and applies the colour levels, units
    ''' and precision hard-coded for that pair. A pair with no branch below is returned with only
    ''' the DataLegend constructor defaults. The key needs at least two pipe-separated numeric
    ''' parts: a key such as "2|14" gives category 2 and measurement 14, while a key with a single
    ''' part or a non-numeric part throws from the indexing or from CInt.
    ''' </summary>
    Public Shared Function CreateDefaultLegend(asKey As String) As DataLegend
        ' A null key and an empty key both raise ArgumentNullException, not ArgumentException.
        If String.IsNullOrEmpty(asKey) Then Throw New ArgumentNullException(NameOf(asKey))

        Dim keyParts = asKey.Split("|"c)
        Dim machineCategory = CType(CInt(keyParts(0)), eMachineCategory)
        Dim measurement = CType(CInt(keyParts(1)), eDataSource)
        Dim leg = New DataLegend(asKey, measurement)
        ' The GpsX styling is chosen for every category, not only Barrel, so a GpsX legend is
        ' never left with defaults.
        If measurement = eDataSource.GpsX Then
            ' RegularBreaker uses an integer percent scale from 0 to 100 in steps of 10. Every
            ' other category gets the 0 to 7 degree scale in the Else branch, where precision is
            ' left at its default.
            If machineCategory = eMachineCategory.RegularBreaker Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(0)
                leg.SetUnitSystem(LORDATIX.Units.eUnit.Percent)
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(10, Color.Orange)
                leg.AddLevel(20, Color.Yellow)
                leg.AddLevel(30, Color.LightGreen)
                leg.AddLevel(40, Color.Green)
                leg.AddLevel(50, Color.LightBlue)
                leg.AddLevel(60, Color.CornflowerBlue)
                leg.AddLevel(70, Color.Blue)
                leg.AddLevel(80, Color.Thistle)
                leg.AddLevel(90, Color.Purple)
                leg.AddLevel(100, Color.Magenta)
            Else
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.SetUnitSystem(LORDATIX.Units.eUnit.Degree)
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(1, Color.Orange)
                leg.AddLevel(2, Color.Yellow)
                leg.AddLevel(3, Color.Green)
                leg.AddLevel(4, Color.LightBlue)
                leg.AddLevel(5, Color.CornflowerBlue)
                leg.AddLevel(6, Color.Blue)
                leg.AddLevel(7, Color.Purple)
            End If
        End If

        ' Only Barrel legends reach this chain. Within it, the first matching branch wins, so a
        ' measurement that is also in IcmvPercentChangeSources and has its own branch further down
        ' would take the percent-change styling.
        If machineCategory = eMachineCategory.Barrel Then
            ' GpsY sets precision and levels but leaves the unit system as DataLegend's default.
            If measurement = eDataSource.GpsY Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(0)

                leg.AddLevel(1, Color.Red)
                leg.AddLevel(2, Color.Orange)
                leg.AddLevel(3, Color.Yellow)
                leg.AddLevel(4, Color.Green)
                leg.AddLevel(5, Color.LightBlue)
                leg.AddLevel(6, Color.CornflowerBlue)
                leg.AddLevel(7, Color.Blue)
                leg.AddLevel(8, Color.Purple)
            ElseIf measurement = eDataSource.GpsZ Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(0)
                leg.SetUnitSystem(LORDATIX.Units.eUnit.Distance_Thou)

                leg.AddLevel(0, Color.Red)
                leg.AddLevel(500, Color.Orange)
                leg.AddLevel(1000, Color.Yellow)
                leg.AddLevel(1500, Color.Green)
                leg.AddLevel(2000, Color.LightBlue)
                leg.AddLevel(2500, Color.CornflowerBlue)
                leg.AddLevel(3000, Color.Blue)
                leg.AddLevel(3500, Color.Purple)
            ElseIf measurement = eDataSource.RmvPass Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(2)
                ' This is the only Barrel legend with two decimals, matching its half-step levels
                ' (0, 0.5, 1 … 3).
                leg.SetUnitSystem(LORDATIX.Units.eUnit.Passes_pass)

                leg.AddLevel(0, Color.Red)
                leg.AddLevel(0.5, Color.Orange)
                leg.AddLevel(1, Color.Yellow)
                leg.AddLevel(1.5, Color.Green)
                leg.AddLevel(2, Color.CornflowerBlue)
                leg.AddLevel(2.5, Color.Blue)
                leg.AddLevel(3, Color.Purple)
            ElseIf measurement = eDataSource.Speed Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.SetUnitSystem(LORDATIX.Units.eUnit.KilometerPerHour)

                ' Three levels: the same red colour is used at 0 and again at 15, with green at 10
                ' between them.
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(10, Color.Green)
                leg.AddLevel(15, Color.Red)
            ElseIf DataSourceType.IcmvPercentChangeSources.Contains(measurement) Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(0)
                leg.SetUnitSystem(LORDATIX.Units.eUnit.PercentageOfChange)
                leg.AddLevel(-10, Color.White)
                leg.AddLevel(-5, Color.AliceBlue)
                leg.AddLevel(0, Color.MediumBlue)
                leg.AddLevel(5, Color.RoyalBlue)
                leg.AddLevel(10, Color.Lime)
                leg.AddLevel(15, Color.Yellow)
                leg.AddLevel(20, Color.DarkOrange)
                leg.AddLevel(25, Color.Crimson)
                leg.AddLevel(30, Color.DarkMagenta)
            ElseIf measurement = eDataSource.ValueFromReference Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(0)
                ' Uses a different unit from the percent-change sources, and a scale from -40 to
                ' 40 in steps of 10 that is symmetric around 0.
                leg.SetUnitSystem(LORDATIX.Units.eUnit.PercentageOfChange_Incremental)
                leg.AddLevel(-40, Color.White)
                leg.AddLevel(-30, Color.AliceBlue)
                leg.AddLevel(-20, Color.MediumBlue)
                leg.AddLevel(-10, Color.RoyalBlue)
                leg.AddLevel(0, Color.Lime)
                leg.AddLevel(10, Color.Yellow)
                leg.AddLevel(20, Color.DarkOrange)
                leg.AddLevel(30, Color.Crimson)
                leg.AddLevel(40, Color.DarkMagenta)

            ElseIf measurement = eDataSource.CCVBench Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Crimson)
                leg.AddLevel(10, Color.DarkGreen)
                leg.AddLevel(33, Color.ForestGreen)
                leg.AddLevel(56, Color.LimeGreen)
                leg.AddLevel(79, Color.Lime)
                leg.AddLevel(101, Color.Indigo)
            ElseIf measurement = eDataSource.RmvMAS Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(100, Color.Yellow)
                leg.AddLevel(110, Color.Cyan)
                leg.AddLevel(120, Color.Blue)
                leg.AddLevel(130, Color.Purple)
                leg.AddLevel(145, Color.Gray)
            ElseIf measurement = eDataSource.OmegadPOT Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Purple)
                leg.AddLevel(80, Color.Blue)
                leg.AddLevel(90, Color.CornflowerBlue)
                leg.AddLevel(100, Color.LightBlue)
                leg.AddLevel(110, Color.Green)
                leg.AddLevel(120, Color.Yellow)
                leg.AddLevel(130, Color.Orange)
                leg.AddLevel(140, Color.Red)
            ElseIf measurement = eDataSource.ConstantCategory1 Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(3, Color.Orange)
                leg.AddLevel(6, Color.Yellow)
                leg.AddLevel(9, Color.Green)
                leg.AddLevel(12, Color.LightBlue)
                leg.AddLevel(15, Color.CornflowerBlue)
                leg.AddLevel(18, Color.Blue)
                leg.AddLevel(21, Color.Purple)
            ElseIf measurement = eDataSource.ConstantCategory2 Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(25, Color.OrangeRed)
                leg.AddLevel(50, Color.DarkOrange)
                leg.AddLevel(75, Color.Orange)
                leg.AddLevel(100, Color.Yellow)
                leg.AddLevel(125, Color.Lime)
                leg.AddLevel(150, Color.SpringGreen)
                leg.AddLevel(175, Color.Cyan)
                leg.AddLevel(200, Color.DodgerBlue)
                leg.AddLevel(225, Color.Blue)

            ElseIf measurement = eDataSource.ConstantCategory3 Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(100, Color.OrangeRed)
                leg.AddLevel(200, Color.DarkOrange)
                leg.AddLevel(300, Color.Orange)
                leg.AddLevel(400, Color.Yellow)
                leg.AddLevel(500, Color.Lime)
                leg.AddLevel(600, Color.SpringGreen)
                leg.AddLevel(700, Color.Cyan)
                leg.AddLevel(800, Color.DodgerBlue)
                leg.AddLevel(900, Color.Blue)

            ElseIf measurement = eDataSource.GapSpeedVariationIcmv Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(300, Color.OrangeRed)
                leg.AddLevel(600, Color.DarkOrange)
                leg.AddLevel(900, Color.Orange)
                leg.AddLevel(1200, Color.Yellow)
                leg.AddLevel(1500, Color.Lime)
                leg.AddLevel(1800, Color.SpringGreen)
                leg.AddLevel(2100, Color.Cyan)
                leg.AddLevel(2400, Color.DodgerBlue)
                leg.AddLevel(2700, Color.Blue)
            ElseIf measurement = eDataSource.AmplitudeObermayer Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Crimson)
                leg.AddLevel(3, Color.MediumSeaGreen)
                leg.AddLevel(5, Color.LimeGreen)
                leg.AddLevel(7, Color.Lime)
                leg.AddLevel(8, Color.MediumBlue)
            ElseIf measurement = eDataSource.VibrationRMVRAW Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.MidnightBlue)
                leg.AddLevel(90, Color.RoyalBlue)
                leg.AddLevel(91, Color.CornflowerBlue)
                leg.AddLevel(92, Color.Yellow)
                leg.AddLevel(93, Color.Orange)
                leg.AddLevel(94, Color.OrangeRed)
                leg.AddLevel(95, Color.GreenYellow)
                leg.AddLevel(96, Color.YellowGreen)
                leg.AddLevel(97, Color.ForestGreen)
                leg.AddLevel(98, Color.DarkGreen)
            ElseIf measurement = eDataSource.VibrationRMVBand1 Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.SetUnitSystem(LORDATIX.Units.eUnit.Kilonewton)
                leg.AddLevel(0, Color.Crimson)
                leg.AddLevel(45, Color.LimeGreen)
                leg.AddLevel(83, Color.Lime)
                leg.AddLevel(120, Color.MediumBlue)

            ElseIf measurement = eDataSource.VibrationRMVBand2 Then
                ' This is the only legend in this method with a White background; all others use
                ' Linen.
                leg.BackgroundColor.SetValue(Color.White)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.MistyRose)
                leg.AddLevel(50, Color.LightPink)
                leg.AddLevel(100, Color.PaleVioletRed)
                leg.AddLevel(150, Color.MediumVioletRed)
                leg.AddLevel(200, Color.IndianRed)
                leg.AddLevel(250, Color.DarkOliveGreen)
                leg.AddLevel(300, Color.Green)
            ElseIf measurement = eDataSource.VibrationRMVBand3 Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                ' The three AmplitudeObermayer band legends and MovingObjects reuse these exact
                ' five levels, each as a separate legend instance, so editing one does not affect
                ' the others.
                leg.AddLevel(0, Color.Yellow)
                leg.AddLevel(10, Color.Red)
                leg.AddLevel(30, Color.Cyan)
                leg.AddLevel(40, Color.Lime)
                leg.AddLevel(65, Color.Gray)
            ElseIf measurement = eDataSource.AmplitudeObermayerBand1 Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Yellow)
                leg.AddLevel(10, Color.Red)
                leg.AddLevel(30, Color.Cyan)
                leg.AddLevel(40, Color.Lime)
                leg.AddLevel(65, Color.Gray)
            ElseIf measurement = eDataSource.AmplitudeObermayerBand2 Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Yellow)
                leg.AddLevel(10, Color.Red)
                leg.AddLevel(30, Color.Cyan)
                leg.AddLevel(40, Color.Lime)
                leg.AddLevel(65, Color.Gray)
            ElseIf measurement = eDataSource.AmplitudeObermayerBand3 Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Yellow)
                leg.AddLevel(10, Color.Red)
                leg.AddLevel(30, Color.Cyan)
                leg.AddLevel(40, Color.Lime)
                leg.AddLevel(65, Color.Gray)
            ElseIf measurement = eDataSource.CmvValidity Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Red)
                leg.AddLevel(20, Color.Orange)
                leg.AddLevel(36, Color.Gold)
                leg.AddLevel(52, Color.Yellow)
                leg.AddLevel(67, Color.Lime)
            ElseIf measurement = eDataSource.MovingObjects Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.AddLevel(0, Color.Yellow)
                leg.AddLevel(10, Color.Red)
                leg.AddLevel(30, Color.Cyan)
                leg.AddLevel(40, Color.Lime)
                leg.AddLevel(65, Color.Gray)
            End If

        End If

        ' Rdv gets the same Level-unit scale for all three seeded categories, so this check sits
        ' outside the category-specific blocks.
        If machineCategory = eMachineCategory.Barrel OrElse machineCategory = eMachineCategory.RegularBreaker OrElse machineCategory = eMachineCategory.RipRap Then
            If measurement = eDataSource.Rdv Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(0)
                leg.SetUnitSystem(LORDATIX.Units.eUnit.Level)
                leg.AddLevel(0, Color.White)
                leg.AddLevel(150, Color.AliceBlue)
                leg.AddLevel(200, Color.MediumBlue)
                leg.AddLevel(225, Color.RoyalBlue)
                leg.AddLevel(250, Color.Lime)
                leg.AddLevel(275, Color.Yellow)
                leg.AddLevel(300, Color.DarkOrange)
                leg.AddLevel(325, Color.Crimson)
                leg.AddLevel(350, Color.DarkMagenta)

            End If
        End If
        ' Uses separate If blocks rather than ElseIf; because the measurement matches at most one
        ' of them, the result is the same.
        If machineCategory = eMachineCategory.RipRap Then
            If measurement = eDataSource.GpsXSection Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(2)
                ' GpsXSection sets two-decimal precision and half-step levels from 4 to 6, but
                ' leaves the unit system at its default, unlike GpsYSection, which sets metres.
                leg.AddLevel(4, Color.Blue)
                leg.AddLevel(4.5, Color.LightBlue)
                leg.AddLevel(5, Color.Green)
                leg.AddLevel(5.5, Color.Orange)
                leg.AddLevel(6, Color.Red)
            End If

            If measurement = eDataSource.GpsYSection Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(2)
                leg.SetUnitSystem(LORDATIX.Units.eUnit.Distance_Meter)

                leg.AddLevel(8, Color.Red)
                leg.AddLevel(8.5, Color.Orange)
                leg.AddLevel(9, Color.Green)
                leg.AddLevel(9.5, Color.LightBlue)
                leg.AddLevel(10, Color.Blue)
            End If
            If measurement = eDataSource.TotalRoundsPerPosition Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(0)

                leg.AddLevel(70, Color.Red)
                leg.AddLevel(75, Color.Orange)
                leg.AddLevel(80, Color.Yellow)
                leg.AddLevel(85, Color.Green)
                leg.AddLevel(90, Color.Blue)
                leg.AddLevel(95, Color.Purple)
            End If
            If measurement = eDataSource.RoundsNbValidityRatio Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(1)
                ' The levels are added in descending order, from 100 down to 85.
                leg.SetUnitSystem(LORDATIX.Units.eUnit.PercentageOfChange)
                leg.AddLevel(100, Color.DarkViolet)
                leg.AddLevel(98, Color.RoyalBlue)
                leg.AddLevel(97, Color.LightBlue)
                leg.AddLevel(96, Color.Turquoise)
                leg.AddLevel(95, Color.ForestGreen)
                leg.AddLevel(94, Color.GreenYellow)
                leg.AddLevel(93, Color.Yellow)
                leg.AddLevel(92, Color.Gold)
                leg.AddLevel(91, Color.DarkOrange)
                leg.AddLevel(90, Color.Red)
                leg.AddLevel(85, Color.Firebrick)
            End If
            If measurement = eDataSource.EvenPasses Then
                leg.BackgroundColor.SetValue(Color.Linen)
                leg.ForegroundColor.SetValue(Color.Black)
                leg.Precision.SetValue(2)
                ' EvenPasses shares the percent-change unit but has its own levels from 0 to 15.
                leg.SetUnitSystem(LORDATIX.Units.eUnit.PercentageOfChange)

                leg.AddLevel(0, Color.DarkViolet)
                leg.AddLevel(2, Color.RoyalBlue)
                leg.AddLevel(3, Color.LightBlue)
                leg.AddLevel(4, Color.Turquoise)
                leg.AddLevel(5, Color.ForestGreen)
                leg.AddLevel(6, Color.GreenYellow)
                leg.AddLevel(7, Color.Yellow)
                leg.AddLevel(8, Color.Gold)
                leg.AddLevel(9, Color.DarkOrange)
                leg.AddLevel(10, Color.Red)
                leg.AddLevel(15, Color.Firebrick)

            End If
        End If
        ' The legend is returned without being added anywhere; the constructor passes it to
        ' AddLegend, which also wires its Changed event.
        Return leg
    End Function


#End Region 'Methods

#Region " Public Methods/Functions "
    ''' <summary>
    ''' Returns True only when the file exists and the whole parse and Read finish without an
    ''' exception. A missing file, malformed XML or any failure inside Read is caught and gives
    ''' False. Legends already updated before a failure stay updated.
    ''' </summary>
    Public Function LoadFromFile(asFile As String) As Boolean
        Try
            If System.IO.File.Exists(asFile) Then
                Using lo_file_reader As XmlReader = XmlReader.Create(asFile)

                    Dim lo_doc As New XPath.XPathDocument(lo_file_reader)
                    Dim lo_nav As XPath.XPathNavigator = lo_doc.CreateNavigator
                    ' Moves from the document root to the top element, the Legends element written
                    ' by Save, so Read can find its Version attribute and ChartLegend children.
                    lo_nav.MoveToFirstChild()
                    Read(lo_nav)
                End Using
                Return True
            End If

        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Overlays saved legends onto the legends already in the collection; it never adds or removes
    ''' keys, so only keys seeded by the constructor are updated. The Version attribute selects how
    ''' keys are matched. A missing Version leaves liVersion at 0, and a version of 3 or less
    ''' matches no branch, so the file is read without changing anything.
    ''' </summary>
    Friend Sub Read(aoXML As XPath.XPathNavigator)
        ' Reused across iterations; TryGetValue overwrites it each time, so no stale legend
        ' carries over.
        Dim lo_legend As DataLegend = Nothing
        Dim lsKey As String

        Dim lo_attr As XPath.XPathNavigator = aoXML.SelectSingleNode("@Version")
        Dim liVersion As Integer

        If lo_attr IsNot Nothing Then liVersion = lo_attr.ValueAsInt

        For Each lv_item_nav As XPath.XPathNavigator In aoXML.Select("ChartLegend")


            ' The current format, written with Version 6 by Save; any higher number is handled the
            ' same way. Each ChartLegend needs a Key attribute, because .Value is read from
            ' SelectSingleNode without a check.
            If liVersion > 5 Then
                lsKey = lv_item_nav.SelectSingleNode("@Key").Value

                If Items.TryGetValue(lsKey, lo_legend) Then
                    lo_legend.Read(lv_item_nav)
                ElseIf KeyToMeasurement(lsKey) = eDataSource.IcmvMdp Then
                    For Each Measurement In DataSourceType.IcmvPercentChangeSources
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, Measurement)
                        Items(lsKey).Read(lv_item_nav)
                    Next
                End If
            ElseIf liVersion > 4 Then
                ' Version 5 keys already use the numeric form; an unknown key is skipped silently.
                lsKey = lv_item_nav.SelectSingleNode("@Key").Value

                If Items.TryGetValue(lsKey, lo_legend) Then lo_legend.Read(lv_item_nav)
            ElseIf liVersion > 3 Then
                ' Version 4 files used three-part text keys, which are remapped to the numeric
                ' Barrel key for the listed measurement. A key not listed is looked up unchanged
                ' and is read only if it happens to match an existing key.
                lsKey = lv_item_nav.SelectSingleNode("@Key").Value
                Select Case lsKey
                    Case "1|6|EVIB"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.VibrationRMVBand1)
                    Case "1|6|CCV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.ConstantCategory1)
                    Case "1|6|Caterpillar CMV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.RmvMAS)
                    Case "1|6|Leica CMV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.VibrationRMVBand3)
                    Case "1|6|Topcon CMV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.AmplitudeObermayerBand2)
                    Case "1|6|Trimble CMV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.AmplitudeObermayerBand3)
                    Case "1|6|Volvo CMV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.MovingObjects)
                    Case "1|6|Dynapac CMV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.ConstantCategory2)
                    Case "1|6|Dynapac E-VIB1"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.ConstantCategory3)
                    Case "1|6|Dynapac E-VIB2"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.GapSpeedVariationIcmv)
                    Case "1|6|EDV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.VibrationRMVRAW)
                    Case "1|6|HMV"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.VibrationRMVBand2)
                    Case "1|6|MCI"
                        lsKey = CreateLegendKey(eMachineCategory.Barrel, eDataSource.AmplitudeObermayerBand1)
                End Select

                If Items.TryGetValue(lsKey, lo_legend) Then lo_legend.Read(lv_item_nav)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Replaces this collection's contents with the legend objects of another collection. The
    ''' objects are shared, not copied, so edits made through either collection reach the same
    ''' DataLegend. Both collections then subscribe to its Changed event, and each raises its own
    ''' ItemChanged. No ItemChanged is raised during the swap, only one CollectionChanged at the
    ''' end.
    ''' </summary>
    Public Sub Read(aoLegends As DataLegendCollection)
        If aoLegends Is Nothing Then Throw New ArgumentNullException(NameOf(aoLegends))

        ' Handlers are detached before clearing, so legends dropped from this collection no longer
        ' raise ItemChanged here.
        For Each leg In InternalLegends.Values
            RemoveHandler leg.Changed, AddressOf Legend_ItemChanged
        Next
        ' Clear keeps the same dictionary instance, so the Items wrapper stays valid.
        InternalLegends.Clear()
        For Each leg In aoLegends.Items.Values
            AddLegend(leg)
        Next
        RaiseEvent CollectionChanged()
    End Sub

    ''' <summary>
    ''' The single entry point for inserting legends. Dictionary.Add throws ArgumentException on a
    ''' key that is already present, and this happens before the handler is attached.
    ''' </summary>
    Private Sub AddLegend(aoLegend As DataLegend)
        InternalLegends.Add(aoLegend.Key, aoLegend)
        AddHandler aoLegend.Changed, AddressOf Legend_ItemChanged
    End Sub
    ''' <summary>
    ''' Writes a Legends element marked Version 6, which Read handles through its newest branch.
    ''' Each legend writes its own ChartLegend content in enumeration order. The writer stays open;
    ''' the caller owns it and flushes it.
    ''' </summary>
    Friend Sub Save(aoWriter As XmlWriter)
        aoWriter.WriteStartElement("Legends")
        aoWriter.WriteAttributeString("Version", "6")
        For Each dl In Items.Values
            dl.Write(aoWriter)
        Next
        aoWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Applies the unit chosen for each legend's measurement in aoUnits. Legends whose measurement
    ''' has no entry keep their current unit system.
    ''' </summary>
    Friend Sub SetUnits(aoUnits As UnitInformation)
        Dim leg_unit As eUnit
        For Each dl In Items.Values
            If aoUnits.Units.TryGetValue(dl.Measurement, leg_unit) Then dl.SetUnitSystem(leg_unit)
        Next
    End Sub

    ''' <summary>
    ''' Reads only the second pipe-separated part; "2|14" gives the measurement whose value is 14.
    ''' Enum.Parse accepts the numeric string, so the three-part version 4 keys also parse, since
    ''' only their second part is used. A key with no pipe throws IndexOutOfRangeException.
    ''' </summary>
    Friend Shared Function KeyToMeasurement(asLegendKey As String) As eDataSource
        Dim sa = asLegendKey.Split("|"c)
        Return DirectCast([Enum].Parse(GetType(eDataSource), sa(1)), eDataSource)
    End Function

    ''' <summary>
    ''' Tries each application data folder in the order GetAppDataPaths returns them; the first
    ''' Legends.xml that loads fully wins.
    ''' </summary>
    Public Shared Function LoadSystemDefaults(aiCategory As eMachineCategory) As DataLegendCollection
        Dim lo_legends As New DataLegendCollection(aiCategory)


        Dim loPaths = Utils.GetAppDataPaths()

        For Each lsAppPath In loPaths

            Dim lsLegendPath = IO.Path.Combine(lsAppPath, "Legends.xml")
            lo_legends = New DataLegendCollection(aiCategory)
            If lo_legends.LoadFromFile(lsLegendPath) Then
                Return lo_legends
            End If
        Next

        ' A failed LoadFromFile can leave some legends already overwritten, so each path starts
        ' from a fresh collection. A fresh default collection is therefore returned when no file
        ' loads.
        lo_legends = New DataLegendCollection(aiCategory)
        Return lo_legends
    End Function

#End Region 'Public Methods/Functions
    ''' <summary>
    ''' ToString("d") writes each enum as its decimal value. A category of value 2 with a
    ''' measurement of value 14 gives "2|14", the form that CreateDefaultLegend and KeyToMeasurement
    ''' parse back.
    ''' </summary>
    Private Shared Function CreateLegendKey(aiMachine As eMachineCategory, aiMeasurement As eDataSource) As String
        Return aiMachine.ToString("d") & "|" & aiMeasurement.ToString("d")
    End Function
End Class
