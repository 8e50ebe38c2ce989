' Holds the settings used before a file import: drum width, distance unit, and primary and
' secondary spatial reference systems. It reads them from XML and writes them back. The two
' numeric settings live in a PropertyCollection keyed by ID, and the reference systems live in
' fields. Setting PrimarySRS or DistanceUnit keeps a projected primary system in the current
' distance unit. Read loads the properties first, so the unit is known before PrimarySRS is
' assigned. When no primary system is stored, Read infers one from other SRS nodes and numbered
' properties, and adds every candidate it finds to a collection the caller supplies.
Imports LORDATIX
Imports LORDATIX.Properties


''' <summary>
''' File pre-initialization settings, for "Import Files" dialog (and any chained dialogs)
''' </summary>
Public NotInheritable Class FileInitialization

  ''' <summary>
  ''' These values are the IDs used to add and look up the two properties in the collection.
  ''' </summary>
  Private Enum eProperty
    DrumWidth = 9
    DistanceUnit = 5
  End Enum


  ''' <summary>
  ''' Backing store for DrumWidth and DistanceUnit. Both getters look their entries up by ID, so the
  ''' collection must be filled before either is read.
  ''' </summary>
  Private Property Properties As PropertyCollection


  Private mPrimarySRS As GeoFramework.SpatialReferenceSystem
  ''' <summary>
  ''' Primary spatial reference system, from which other coordinate values will be derived e.g. cartesian values.
  ''' </summary>
  Public Property PrimarySRS As GeoFramework.SpatialReferenceSystem
    Get
      Return Me.mPrimarySRS
    End Get
    Set(ByVal aoSRS As GeoFramework.SpatialReferenceSystem)
      ' With no distance unit, the system is stored as given. Otherwise a degree-based system is
      ' kept unchanged, and any other system is replaced by a new one built from it and the
      ' current DistanceUnit; for example, a feet-based system assigned while the unit is Meter
      ' becomes a meter-based copy.
      If (Me.DistanceUnit = Units.eUnit.None) Then
        Me.mPrimarySRS = aoSRS
      Else
        If aoSRS IsNot Nothing Then
          'Ignore custom SRS for this specific DistanceUnit setting
          If (aoSRS.Unit = Units.eUnit.Degree) Then
            Me.mPrimarySRS = aoSRS
          Else
            Me.mPrimarySRS = New GeoFramework.SpatialReferenceSystem(aoSRS, Me.DistanceUnit)
          End If
        Else
          Me.mPrimarySRS = Nothing
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Secondary (optional) spatial reference system.
  ''' </summary>
  ''' <remarks>Used to populate other local coordinates.</remarks>
  Public Property SecondarySRS As GeoFramework.SpatialReferenceSystem

  ''' <summary>
  ''' Distance unit, as specified by PropertyID.DistanceUnit.
  ''' </summary>
  ''' <remarks>Changing this value will affect PrimarySRS, if applicable.</remarks>
  Public Property DistanceUnit As Units.eUnit
    Get
      ' The stored Int32 is cast straight to the unit enum.
      Return CType(Me.Properties.ItemAsInt32(CInt(eProperty.DistanceUnit)).GetValue(), Units.eUnit)
    End Get
    Set(aValue As Units.eUnit)
      ' The value is stored before the checks below, which read it back through the getter. If the
      ' exception below is thrown, the new value stays stored.
      Me.Properties.ItemAsInt32(CInt(eProperty.DistanceUnit)).SetValue(aValue)

      'Update PrimarySRS to use new units, if necessary
      If Me.PrimarySRS IsNot Nothing Then
        If (Me.DistanceUnit = Units.eUnit.None) Then
          ' None is refused only while a primary system exists; with no primary system, any unit
          ' is accepted.
          Throw New ArgumentException("Distance unit cannot be None if PrimarySRS is set.")
        End If

        ' Degree-based systems are left alone, and a projected system is rebuilt only when its
        ' unit differs. The rebuilt system goes through the PrimarySRS setter, which applies the
        ' same unit rule again.
        If Me.PrimarySRS.Unit <> Units.eUnit.Degree AndAlso Me.PrimarySRS.Unit <> Me.DistanceUnit Then
          Me.PrimarySRS = New GeoFramework.SpatialReferenceSystem(Me.PrimarySRS, Me.DistanceUnit)
        End If
      End If

    End Set
  End Property

  Public ReadOnly Property DrumWidth As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(CInt(eProperty.DrumWidth))
    End Get
  End Property

#Region "Constructor"

  Public Sub New()
    ' Both entries must be added here, before anything reads DrumWidth or DistanceUnit.
    Me.Properties = New PropertyCollection
    Me.Properties.Add(CInt(eProperty.DrumWidth), "DrumWidth", eDataType.DTSingle)
    Me.Properties.Add(CInt(eProperty.DistanceUnit), "DistanceUnit", eDataType.DTInt32)

    ' Once the drum width entry exists, it is set up with meters as its unit.
    With Me.DrumWidth.NumericInfo
      .InitializeUnits(Units.eUnit.Meter)
    End With

  End Sub

#End Region 'Constructor

#Region "Read and Write Methods"

  Public Sub Read(ByVal aoNavigator As Xml.XPath.XPathNavigator, ByVal aoAvailableSRS As ICollection(Of GeoFramework.SpatialReferenceSystem))
    ' A missing navigator leaves every setting at its default instead of throwing.
    If aoNavigator Is Nothing Then Exit Sub

    ' Properties are loaded before PrimarySRS is assigned, so the setter sees the stored
    ' DistanceUnit when deciding whether to rebuild the system.
    PropertiesXmlReader.LoadData(Me.Properties, aoNavigator)

    'PrimarySRS is the SpatialReferenceSystem from which other coordinates are derived.
    Me.PrimarySRS = ReaderUtils.ReadSRS(aoNavigator.SelectSingleNode("PrimarySRS"))
    Me.SecondarySRS = ReaderUtils.ReadSRS(aoNavigator.SelectSingleNode("SecondarySRS"))

    If Me.PrimarySRS Is Nothing Then
      'If PrimarySRS is Nothing, try to use other sources of spatial reference to see 
      'If we can guess the PrimarySRS.

      'UTM values are kept in "UtmSRS"
      'Minnesota County may be kept in "PrimarySRS" or "MinnesotaCountySRS"
      'Australia may be kept in "PrimarySRS" or "AustraliaSRS"
      Me.PrimarySRS = ReaderUtils.ReadSRS(aoNavigator.SelectSingleNode("SelectedSRS"))
      ' Candidates stored in their own nodes. Any of them may be Nothing, and the zone lookups
      ' below can replace some of them.
      Dim utmSRS As GeoFramework.SpatialReferenceSystem = ReaderUtils.ReadSRS(aoNavigator.SelectSingleNode("UtmSRS"))
      Dim statePlaneSRS As GeoFramework.SpatialReferenceSystem = ReaderUtils.ReadSRS(aoNavigator.SelectSingleNode("StatePlaneSRS"))
      Dim minnesotaSRS As GeoFramework.SpatialReferenceSystem = ReaderUtils.ReadSRS(aoNavigator.SelectSingleNode("MinnesotaCountySRS"))
      Dim ocrsSRS As GeoFramework.SpatialReferenceSystem = ReaderUtils.ReadSRS(aoNavigator.SelectSingleNode("OcrsSRS"))
      Dim australiaSRS As GeoFramework.SpatialReferenceSystem = ReaderUtils.ReadSRS(aoNavigator.SelectSingleNode("AustraliaSRS"))

      Dim coordinateSystem As GeoFramework.eCoordinateSystem
      ' Property ID 6 holds the coordinate system choice. Without it, no zone-based inference
      ' happens, and coordinateSystem keeps its default value for the list additions further down.
      Dim coordinateSystemNavigator As Xml.XPath.XPathNavigator = aoNavigator.SelectSingleNode("Property[@ID=6]")
      If coordinateSystemNavigator IsNot Nothing Then
        coordinateSystem = CType(coordinateSystemNavigator.ValueAsInt, GeoFramework.eCoordinateSystem)
        Dim zoneID As Int32
        ' Zone lookups run only if SelectedSRS gave nothing. The nodes for properties 8, 4, 3 and
        ' 7 are read without a null check, so they must exist whenever property 6 does.
        If Me.PrimarySRS Is Nothing Then
          zoneID = aoNavigator.SelectSingleNode("Property[@ID=8]").ValueAsInt
          If zoneID > 0 Then
            ' A positive zone ID replaces whatever the MinnesotaCountySRS node gave; UTM needs a
            ' defined hemisphere as well as a positive zone.
            minnesotaSRS = GeoFramework.KnownSpatialReferences.FromMinnesotaZoneID(zoneID)
          End If

          zoneID = aoNavigator.SelectSingleNode("Property[@ID=4]").ValueAsInt
          Dim hemisphere As GeoFramework.eHemisphere = CType(aoNavigator.SelectSingleNode("Property[@ID=3]").ValueAsInt, GeoFramework.eHemisphere)
          If (zoneID > 0) AndAlso hemisphere <> GeoFramework.eHemisphere.Undefined Then
            utmSRS = GeoFramework.KnownSpatialReferences.FromUTMZoneID(zoneID, hemisphere)
          End If

          zoneID = aoNavigator.SelectSingleNode("Property[@ID=7]").ValueAsInt
          If zoneID > 0 Then
            statePlaneSRS = GeoFramework.KnownSpatialReferences.FromStatePlaneZoneID(zoneID)
          End If

          ' The primary system follows the coordinate system type. A type with no Case, or a
          ' zone-based case whose candidate is still Nothing, leaves PrimarySRS as Nothing.
          Select Case coordinateSystem
            Case GeoFramework.eCoordinateSystem.Geographic
              Me.PrimarySRS = GeoFramework.KnownSpatialReferences.GRS80
            Case GeoFramework.eCoordinateSystem.Easting_Northing, GeoFramework.eCoordinateSystem.Custom
              Me.PrimarySRS = GeoFramework.KnownSpatialReferences.WebMercator
            Case GeoFramework.eCoordinateSystem.Minnesota
              Me.PrimarySRS = minnesotaSRS
            Case GeoFramework.eCoordinateSystem.StatePlane
              Me.PrimarySRS = statePlaneSRS
            Case GeoFramework.eCoordinateSystem.UTM
              If (utmSRS Is Nothing) Then
                If (aoAvailableSRS IsNot Nothing) Then
                  ' With no UTM zone from the file, the caller's list is searched; the last
                  ' matching item in enumeration order wins.
                  For Each item In aoAvailableSRS
                    If (GeoFramework.KnownSpatialReferences.UTMZones.Contains(item)) Then
                      utmSRS = item
                    End If
                  Next
                End If
              End If
              Me.PrimarySRS = utmSRS
          End Select
        End If

      End If

      ' For a geographic primary, later checks overwrite earlier ones, so the secondary goes by
      ' precedence: Australia, then OCRS, Minnesota, state plane and UTM. This replaces any
      ' secondary read from the SecondarySRS node.
      If (Me.PrimarySRS IsNot Nothing) AndAlso (Me.PrimarySRS.IsGeographic) Then
        If (utmSRS IsNot Nothing) Then
          Me.SecondarySRS = utmSRS
        End If
        If (statePlaneSRS IsNot Nothing) Then
          Me.SecondarySRS = statePlaneSRS
        End If
        If (minnesotaSRS IsNot Nothing) Then
          Me.SecondarySRS = minnesotaSRS
        End If
        If (ocrsSRS IsNot Nothing) Then
          Me.SecondarySRS = ocrsSRS
        End If
        If (australiaSRS IsNot Nothing) Then
          Me.SecondarySRS = australiaSRS
        End If
      End If

      ' Every candidate found is reported back through the caller's collection, and nothing here
      ' checks for entries already present. For example, a UTM zone taken from that list above is
      ' added to it a second time.
      If aoAvailableSRS IsNot Nothing Then
        If coordinateSystem = GeoFramework.eCoordinateSystem.Geographic Then
          aoAvailableSRS.Add(GeoFramework.KnownSpatialReferences.GRS80)
        End If
        If coordinateSystem = GeoFramework.eCoordinateSystem.Easting_Northing Then
          aoAvailableSRS.Add(GeoFramework.KnownSpatialReferences.WebMercator)
        End If
        If utmSRS IsNot Nothing Then
          aoAvailableSRS.Add(utmSRS)
        End If
        If statePlaneSRS IsNot Nothing Then
          aoAvailableSRS.Add(statePlaneSRS)
        End If
        If minnesotaSRS IsNot Nothing Then
          aoAvailableSRS.Add(minnesotaSRS)
        End If
        If ocrsSRS IsNot Nothing Then
          aoAvailableSRS.Add(ocrsSRS)
        End If
        If australiaSRS IsNot Nothing Then
          aoAvailableSRS.Add(australiaSRS)
        End If
      End If
    End If
  End Sub

  Public Sub Write(ByVal aoWriter As Xml.XmlWriter)
    ' Unlike Read, a missing writer is an error rather than a no-op.
    If aoWriter Is Nothing Then Throw New ArgumentNullException("aoWriter")

    aoWriter.WriteStartElement("FileInitialization")
    PropertiesXmlWriter.Write(Me.Properties, aoWriter)
    ' Both systems are written under the node names Read looks up first, so a file saved with a
    ' primary system skips the inference path when read back.
    ReaderUtils.WriteSRS(aoWriter, "PrimarySRS", Me.PrimarySRS)
    ReaderUtils.WriteSRS(aoWriter, "SecondarySRS", Me.SecondarySRS)
    aoWriter.WriteEndElement()
  End Sub

#End Region 'Read and Write Methods

End Class
