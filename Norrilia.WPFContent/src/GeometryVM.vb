' Shows the definition points of a geometry filter as a list of coordinates in a chosen spatial
' reference system. Update sets the captions and number format for the target system and empties
' Items. It then projects the filter's stored eastings and northings from the source system to the
' target system and adds one CoordinateVM for each point. Views bind to Items, the two captions
' and StringFormat.
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Languages

Public NotInheritable Class GeometryVM
    Inherits ObservableObject

#Region " Properties "
    ''' <summary>
    ''' The initial format is six decimals, the same format that Update gives geographic targets.
    ''' </summary>
    Private _stringFormat As String = "f6"
    Public Property StringFormat As String
        Get
            Return Me._stringFormat
        End Get
        Private Set(ByVal value As String)
            Me.SetProperty(Me._stringFormat, value)
        End Set
    End Property

    Private mNorthingCaption As String = String.Empty
    Public Property NorthingCaption As String
        Get
            Return Me.mNorthingCaption
        End Get
        Set(ByVal value As String)
            Me.Set(Me.mNorthingCaption, value)
        End Set
    End Property
    Private mEastingCaption As String = String.Empty
    Public Property EastingCaption As String
        Get
            Return Me.mEastingCaption
        End Get
        Set(ByVal value As String)
            Me.Set(Me.mEastingCaption, value)
        End Set
    End Property

    Public ReadOnly Property Items As ObservableItemCollection(Of CoordinateVM)

    Public Sub New()
        MyBase.New()
        Me._Items = New ObservableItemCollection(Of CoordinateVM)
    End Sub

    Friend Sub Update(ByVal aoFilter As GeometryBase, ByVal aoSourceSRS As SpatialReferenceSystem, ByVal aoTargetSRS As SpatialReferenceSystem)
        If aoTargetSRS.IsGeographic Then
            Me.NorthingCaption = Strings.Latitude
            Me.EastingCaption = Strings.Longitude
            Me.StringFormat = "f6"
        Else
            ' The unit's short name is appended straight after the localized caption with no
            ' separator, so any spacing must come from the string resource.
            Me.NorthingCaption = String.Concat(Strings.Northing, UnitConversion.Units(aoTargetSRS.Unit).ToString(UnitFormat.ShortName))
            Me.EastingCaption = String.Concat(Strings.Easting, UnitConversion.Units(aoTargetSRS.Unit).ToString(UnitFormat.ShortName))
            ' Projected coordinates get one decimal and geographic ones get six: 12.3456789 shows
            ' as 12.3 here and as 12.345679 with f6.
            Me.StringFormat = "f1"
        End If

        '==== clear collection (ring buffers contained in a GridEditor cannot be cleared)
        Dim lnIndex As Int32
        ' Removing from the end keeps each remaining index valid and avoids shifting the later
        ' items on every removal.
        For lnIndex = Me.Items.Count - 1 To 0 Step -1
            Me.Items.RemoveAt(lnIndex)
        Next lnIndex

        '==== Project Points
        Dim loResult As ArrayResult = Utils.ConvertLocations(aoFilter.DefinitionEastings.GetValues, aoFilter.DefinitionNorthings.GetValues,
                                        aoSourceSRS, aoTargetSRS)
        Dim loCoord As CoordinateVM
        ' For any conversion result other than Success, Items stays empty after the clear above.
        If loResult.Result = eConversionResult.Success Then
            ' X and Y are read at the same index from one result, with X used as the easting and Y
            ' as the northing.
            For lnIndex = 0 To loResult.X.Length - 1
                loCoord = New CoordinateVM
                loCoord.Easting = loResult.X(lnIndex)
                loCoord.Northing = loResult.Y(lnIndex)
                Me.Items.Add(loCoord)
            Next lnIndex
        End If
    End Sub

#End Region

End Class
