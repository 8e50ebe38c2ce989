' Maps data values to colour indexes through a sorted list of legend levels, each pairing a lower
' bound with a colour. Callers refill the list by calling BeginUpdate, then AddLevel for each
' level, then EndUpdate, which raises Changed with the legend's key. ValuesToColors returns level
' indexes that line up with the array from Colors. Precision sets the decimal digits of each
' level's lower bound, and MeasurementUnit, once set by SetUnitSystem, sets the unit of levels
' added afterwards; Read and Write keep the properties and levels as XML.
Imports System.Collections.ObjectModel
Imports System.Xml
Imports System.Drawing

Imports LORDATIX.Properties
Imports LORDATIX.Collections
Imports LORDATIX.Utilities
Imports LORDATIX.Units
Imports System.Xml.XPath
Imports Norrilia.Readers

Public NotInheritable Class DataLegend
    ''' <summary>
    ''' Raised only by EndUpdate; AddLevel, BeginUpdate, Read and SetUnitSystem change the levels
    ''' without raising it.
    ''' </summary>
    Public Event Changed(ByVal asKey As String)

#Region "Enums"
    Private Enum eProperty As Integer ' PROPERTYORDER. DO NOT REORDER.
        BackgroundColor = 1
        ForegroundColor = 2
        Precision = 3
        Name = 4
        '...insert new IDs here (in order) and update MaxPropertyID in PropertiesXMLReader.vb
    End Enum

#End Region

#Region "Properties"
    ''' <summary>
    ''' Only SetUnitSystem assigns this; while it is None, AddLevel gives a new level's lower bound
    ''' no unit.
    ''' </summary>
    Private mMeasurementUnit As eUnit = eUnit.None 'assigned when first level added
    Private mMeasurement As eDataSource
    Private mKey As String

    Private ReadOnly Property Properties As New PropertyCollection()
    Public ReadOnly Property BackgroundColor As TGColor
        Get
            Return Me.Properties.ItemAsColor(eProperty.BackgroundColor)
        End Get
    End Property
    Public ReadOnly Property ForegroundColor As TGColor
        Get
            Return Me.Properties.ItemAsColor(eProperty.ForegroundColor)
        End Get
    End Property
    Public ReadOnly Property Precision As TGInt32
        Get
            Return Me.Properties.ItemAsInt32(eProperty.Precision)
        End Get
    End Property
    Public Property MeasurementUnit As eUnit
        Get
            Return mMeasurementUnit
        End Get
        Private Set(value As eUnit)
            mMeasurementUnit = value
        End Set
    End Property
    Public Property Measurement As eDataSource
        Get
            Return mMeasurement
        End Get
        Private Set(value As eDataSource)
            mMeasurement = value
        End Set
    End Property
    Public Property Key As String
        Get
            Return mKey
        End Get
        Private Set(value As String)
            mKey = value
        End Set
    End Property
    Private ReadOnly Property mLevels As New List(Of DataLegendLevel)

    ''' <summary>
    ''' Each call wraps the live list in a new read-only view, so callers cannot add or remove
    ''' levels but do see later changes made by AddLevel or Read.
    ''' </summary>
    Public ReadOnly Property Levels As ReadOnlyCollection(Of DataLegendLevel)
        Get
            Return New ReadOnlyCollection(Of DataLegendLevel)(mLevels)
        End Get
    End Property
#End Region

#Region "Define Members"
    Private Sub New()
        Me.Properties.Add(New TGColor(eProperty.BackgroundColor, eProperty.BackgroundColor.ToString()))
        Me.Properties.Add(New TGColor(eProperty.ForegroundColor, eProperty.ForegroundColor.ToString()))
        Me.Properties.Add(New TGInt32(eProperty.Precision, eProperty.Precision.ToString()))
    End Sub

    Friend Sub New(ByVal asKey As String, ByVal aiMeasurement As eDataSource)
        Me.New()
        Me.Key = asKey
        Me.Measurement = aiMeasurement
        ' Default of one decimal digit, copied into each level's lower bound when the level is
        ' added or read.
        Me.Precision.SetValue(1)
    End Sub

    Public Sub BeginUpdate()
        Me.mLevels.Clear()
    End Sub

    Public Sub AddLevel(ByVal afLowerBound As Single, ByVal aiColor As System.Drawing.Color)

        Dim loLevel As New DataLegendLevel(afLowerBound, aiColor)
        ' The digit count is copied once, when the level is created, so a later change to
        ' Precision does not reach levels already in the list.
        loLevel.LowerBound.NumericInfo.NumberDecimalDigits = Me.Precision.GetValue()
        If Me.MeasurementUnit <> eUnit.None Then
            loLevel.LowerBound.NumericInfo.InitializeUnits(Me.MeasurementUnit)
        End If

        Me.mLevels.Add(loLevel)
        ' Re-sorting after each add lets callers add levels in any order; ValuesToColors depends
        ' on the order this leaves.
        Me.mLevels.Sort()
    End Sub
    Public Sub EndUpdate()
        RaiseEvent Changed(Me.Key)
    End Sub

    ''' <summary>
    ''' For each value, picks the first level in list order whose lower bound, converted to aiUnit,
    ''' the value reaches. A value below every bound keeps the last index, and NaN gets -1. With
    ''' bounds 30, 20, 10 in that order, 25 gives 1, 40 gives 0 and 5 gives 2. With no levels,
    ''' liLevelCount is -1, so every result is -1.
    ''' </summary>
    Friend Function ValuesToColors(ByVal afValues() As Single, ByVal aiUnit As LORDATIX.Units.eUnit) As Integer()
        Dim liLevelCount As Integer = Me.mLevels.Count - 1
        Dim liResults(0 To afValues.Length - 1) As Integer
        Dim lafLevels(0 To mLevels.Count - 1) As Single
        For liIndex = 0 To afValues.Length - 1
            liResults(liIndex) = liLevelCount
        Next

        For liIndex = 0 To mLevels.Count - 1
            lafLevels(liIndex) = Me.mLevels(liIndex).LowerBound.GetValue(aiUnit)
        Next
        For liIndex As Integer = 0 To afValues.Length - 1
            If Single.IsNaN(afValues(liIndex)) Then
                liResults(liIndex) = -1
                Continue For
            End If

            For liTargetLevel As Integer = 0 To liLevelCount
                If afValues(liIndex) >= lafLevels(liTargetLevel) Then
                    liResults(liIndex) = liTargetLevel
                    Exit For
                End If
            Next liTargetLevel
        Next liIndex

        Return liResults
    End Function

    ''' <summary>
    ''' Integer form of the Single overload: bounds are read in their own unit and passed through
    ''' Convert.ToInt32, which rounds a fractional bound instead of cutting it off. There is no NaN
    ''' case, so -1 appears only when there are no levels.
    ''' </summary>
    Friend Function ValuesToColors(ByVal aiValues() As Integer) As Integer()
        Dim liLevelCount As Integer = Me.mLevels.Count - 1
        Dim liResults(0 To aiValues.Length - 1) As Integer
        Dim laiLevels(0 To mLevels.Count - 1) As Integer
        For liIndex As Integer = 0 To aiValues.Length - 1
            liResults(liIndex) = liLevelCount
        Next
        For liIndex = 0 To mLevels.Count - 1
            laiLevels(liIndex) = Convert.ToInt32(Me.mLevels(liIndex).LowerBound.GetValue())
        Next
        For liIndex As Integer = 0 To aiValues.Length - 1
            For liTargetLevel As Integer = 0 To liLevelCount
                If aiValues(liIndex) >= laiLevels(liTargetLevel) Then
                    liResults(liIndex) = liTargetLevel
                    Exit For
                End If
            Next liTargetLevel
        Next liIndex

        Return liResults
    End Function

    ''' <summary>
    ''' Colours are in list order, so an index from ValuesToColors picks out its level's colour
    ''' here; a -1 result has no entry and must be handled by the caller.
    ''' </summary>
    Friend Function Colors() As Color()
        Dim lafResult(0 To Me.Levels.Count - 1) As Color

        For liLevel As Integer = 0 To Me.Levels.Count - 1
            lafResult(liLevel) = Me.Levels(liLevel).Color.GetValue
        Next

        Return lafResult
    End Function

#End Region

#Region "Persistence Methods"
    ''' <summary>
    ''' Replaces the properties and all levels from the XML node without raising Changed; Key and
    ''' Measurement are not read here and keep their constructor values.
    ''' </summary>
    Public Sub Read(ByVal aoXML As XPath.XPathNavigator)

        Dim loLevel As DataLegendLevel
        Dim liUnit As eUnit = eUnit.None
        Dim loNavigator As XPathNavigator

        Me.mLevels.Clear()
        LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.Properties, aoXML)
        For Each oNode As XPath.XPathNavigator In aoXML.Select("ChartLegendLevel")
            'deserialization guards against uninitialized enum values
            loNavigator = oNode.SelectSingleNode("Property[@ID=2]/@Unit")
            ' liUnit is declared outside the loop, so a unit found on one level node also applies
            ' to later nodes that have no Unit attribute.
            If loNavigator IsNot Nothing Then liUnit = CType(CInt(loNavigator.Value), eUnit)

            loLevel = New DataLegendLevel
            ' The unit is set before Load, so Load fills a bound that already carries its saved
            ' unit.
            If liUnit <> eUnit.None Then
                loLevel.LowerBound.NumericInfo.InitializeUnits(liUnit)
            End If
            loLevel.Load(oNode)
            ' Runs after LoadData has restored Precision, so levels take the saved digit count and
            ' not the default of one.
            loLevel.LowerBound.NumericInfo.NumberDecimalDigits = Me.Precision.GetValue()
            Me.mLevels.Add(loLevel)
        Next
        Me.mLevels.Sort()

    End Sub

    Public Sub Write(ByVal aoWriter As XmlWriter)

        aoWriter.WriteStartElement("ChartLegend")
        aoWriter.WriteAttributeString("Key", Me.Key)
        aoWriter.WriteAttributeString("Measurement", CStr(CInt(Me.Measurement)))
        LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)
        For Each loLevel As DataLegendLevel In mLevels
            loLevel.Save(aoWriter)
        Next loLevel
        aoWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Sets the unit for later AddLevel calls and also applies it to every level already in the
    ''' list.
    ''' </summary>
    Public Sub SetUnitSystem(ByVal aiUnit As eUnit)
        MeasurementUnit = aiUnit

        For Each loLevel As DataLegendLevel In Me.mLevels
            loLevel.SetUnitSystem(aiUnit)
        Next loLevel
    End Sub

#End Region

End Class
