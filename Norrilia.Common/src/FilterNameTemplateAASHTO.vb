' Builds filter-group names and the filters behind them from route, material, lift, centerline
' offset and travel direction, and keeps the settings as XML properties. Read loads the
' properties, converts legacy integer-coded properties into string values and, for files below
' version 2, seeds the recent data-lot settings from them; Write always emits version 2 with a
' RecentSettings element. The CreateGroups overloads create or rename groups in three folders: lot
' data groups, lift groups (a lot name with offset and direction cleared) and filter groups.
' Filter-group changes then run CreateFilters to build override, data and operation filters and
' link them to the matching groups. The CreateSettings overloads rebuild settings objects from a
' group name or from XML, and the two Recent fields carry the last used values between calls.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX
Imports LORDATIX.Units
Imports Norrilia.Readers


''' <summary>
''' Key is stamped as GeneratorID on the groups, the data filter and the operation filters made
''' here, and the methods below use that stamp to recognise their own items.
''' </summary>
Public NotInheritable Class FilterNameTemplateAASHTO
  Inherits FilterNameTemplate


#Region "Fields"

  ''' <summary>
  ''' Last settings used to add or rename a lot data group; Write saves it under RecentSettings, and
  ''' Read fills it either from that element or from legacy properties.
  ''' </summary>
  Private _RecentDataLotSettings As New AashtoDataLotInfo
  ''' <summary>
  ''' Last settings used to add or rename a filter group; it is stored next to the data-lot settings
  ''' under RecentSettings.
  ''' </summary>
  Private _RecentGroupSettings As New AashtoFilterGroupInfo

#End Region


#Region "Private Enumerations"

  ''' <summary>
  ''' These numbers are the IDs stored in the XML Property elements, so they must not change.
  ''' CenterlineOffset onward take 23 to 27. IDs 7, 10, 12 and 18 are read only as legacy data
  ''' in Read.
  ''' </summary>
  Private Enum eProperty

    RouteNumber = 8

    SiteZones = 9

    NumberOfLifts = 11

    CustomLaneOffsets = 13

    DirectionOfTravel = 14

    CustomSiteZones = 16

    NamingTemplateKey = 19

    RouteSystemValue = 20

    LaneOffsetValues = 21

    MaterialValues = 22

    CenterlineOffset = 23
    ''' <summary>
    ''' The members from here on get their values from declaration order, so any new member must go
    ''' after CustomSiteZone or the stored IDs shift.
    ''' </summary>
    MaterialValue
    LiftNumber
    TravelDirection
    CustomSiteZone

  End Enum

#End Region


#Region "Public Properties"

  ''' <summary>
  ''' Returns the live field instance (a reference type, as the TryCast calls below show), so
  ''' CopyFrom calls made on it persist and are saved by Write.
  ''' </summary>
  Public ReadOnly Property RecentDataLotSettings As AashtoDataLotInfo
    Get
      Return _RecentDataLotSettings
    End Get
  End Property

  Public ReadOnly Property RecentGroupSettings As AashtoFilterGroupInfo
    Get
      Return _RecentGroupSettings
    End Get
  End Property

#End Region


#Region "Public Properties : Custom Properties"

  Public ReadOnly Property NamingTemplateKey As Properties.TGString
    Get
      Return Properties.ItemAsString(eProperty.NamingTemplateKey)
    End Get
  End Property

  Private ReadOnly Property RouteSystemValue As Properties.TGString
    Get
      Return Properties.ItemAsString(eProperty.RouteSystemValue)
    End Get
  End Property

  Private ReadOnly Property SiteZones As Properties.TGStringArray
    Get
      Return Properties.ItemAsStringArray(eProperty.SiteZones)
    End Get
  End Property

  Private ReadOnly Property CustomSiteZones As Properties.TGString
    Get
      Return Properties.ItemAsString(eProperty.CustomSiteZones)
    End Get
  End Property

  Private ReadOnly Property NumberOfLifts As Properties.TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.NumberOfLifts)
    End Get
  End Property

  Private ReadOnly Property CustomLaneOffsets As Properties.TGString
    Get
      Return Properties.ItemAsString(eProperty.CustomLaneOffsets)
    End Get
  End Property

  ''' <summary>
  ''' DirectCast is valid because the constructor registers this ID as a TravelDirectionArray object
  ''' instead of a plain data type.
  ''' </summary>
  Private ReadOnly Property DirectionOfTravel As TravelDirectionArray
    Get
      Return DirectCast(Properties.Item(eProperty.DirectionOfTravel), TravelDirectionArray)
    End Get
  End Property

  Private ReadOnly Property LaneOffsetValues As Properties.TGStringArray
    Get
      Return Properties.ItemAsStringArray(eProperty.LaneOffsetValues)
    End Get
  End Property

  Private ReadOnly Property MaterialValues As Properties.TGStringArray
    Get
      Return Properties.ItemAsStringArray(eProperty.MaterialValues)
    End Get
  End Property

#End Region


#Region "Public Methods"

  ''' <summary>
  ''' Every property ID must be registered here before Read runs, so that LoadData has an entry to
  ''' fill for each stored Property element.
  ''' </summary>
  Public Sub New()

    Properties.Add(New TravelDirectionArray(eProperty.DirectionOfTravel, "DirectionOfTravel"))
    Properties.Add(eProperty.RouteNumber, "RouteNumber", LORDATIX.Properties.eDataType.String)
    Properties.Add(eProperty.SiteZones, "SiteZones", LORDATIX.Properties.eDataType.Array)
    Properties.Add(eProperty.CustomSiteZones, "CustomSiteZones", LORDATIX.Properties.eDataType.String)
    Properties.Add(eProperty.CustomSiteZone, "CustomSiteZone", LORDATIX.Properties.eDataType.String)

    Properties.Add(eProperty.NumberOfLifts, "NumberOfLifts", LORDATIX.Properties.eDataType.Int32)
    Properties.Add(eProperty.CustomLaneOffsets, "CustomLaneOffsets", LORDATIX.Properties.eDataType.String)

    Properties.Add(eProperty.NamingTemplateKey, "NamingTemplateKey", LORDATIX.Properties.eDataType.String)
    Properties.Add(eProperty.RouteSystemValue, "RouteSystemValue", LORDATIX.Properties.eDataType.String)
    Properties.Add(eProperty.LaneOffsetValues, "LaneOffsetValues", LORDATIX.Properties.eDataType.Array)
    Properties.Add(eProperty.MaterialValues, "MaterialValues", LORDATIX.Properties.eDataType.Array)

    Properties.Add(eProperty.CenterlineOffset, "CenterlineOffset", LORDATIX.Properties.eDataType.String)
    Properties.Add(eProperty.MaterialValue, "MaterialValue", LORDATIX.Properties.eDataType.String)
    Properties.Add(eProperty.LiftNumber, "LiftNumber", LORDATIX.Properties.eDataType.Int32)
    Properties.Add(New TravelDirection(eProperty.TravelDirection, "TravelDirection"))
    ' Written as the ID attribute by Write and compared against GeneratorID throughout this class.
    Key = "2"
    Name = "PrideRio"
    ' Defaults to one lift, so the lift searches in CreateSettings run at least once for a new
    ' template.
    NumberOfLifts.SetValue(1)
  End Sub

  ''' <summary>
  ''' LoadData runs first and the legacy conversions afterwards, so a converted legacy value
  ''' overwrites whatever the current property held. lnVersion stays 0 when the Version attribute is
  ''' missing.
  ''' </summary>
  Friend Overrides Sub Read(aoNavigator As XPathNavigator)
    Dim lnVersion As Integer
    Dim loNode As XPathNavigator
    Dim loIDs As New Collection(Of Integer)
    Dim loNames As New Collection(Of String)

    loNode = aoNavigator.SelectSingleNode("@Version")
    If loNode IsNot Nothing Then lnVersion = loNode.ValueAsInt

    LORDATIX.Properties.PropertiesXmlReader.LoadData(Properties, aoNavigator)
    ' A stored lift count of zero is raised to 1 with notifications off, so loading does not raise
    ' change events.
    If NumberOfLifts.GetValue() = 0 Then
      Properties.AllowNotifications = False
      NumberOfLifts.SetValue(1)
      Properties.AllowNotifications = True
    End If

    'Convert the old integer to the new string key.
    loNode = aoNavigator.SelectSingleNode("Property[@ID=7]")
    If loNode IsNot Nothing Then
      ' Legacy codes 1 to 5 map to route-system keys; any other code leaves RouteSystemValue as
      ' LoadData set it.
      Select Case loNode.SelectSingleNode("Value").ValueAsInt
        Case 1 : RouteSystemValue.SetValue("TH")
        Case 2 : RouteSystemValue.SetValue("CSAH")
        Case 3 : RouteSystemValue.SetValue("CR")
        Case 4 : RouteSystemValue.SetValue("MSAH")
        Case 5 : RouteSystemValue.SetValue("MS")
      End Select
    End If

    'Load single ID values into the ID collection.
    loIDs.Clear()
    loNames.Clear()
    ' Legacy material IDs come from single ID 10 first, then from array ID 18, so with ID 10 = 2
    ' and ID 18 = [1, 4] the result is WMA, HMA, SMA.
    loNode = aoNavigator.SelectSingleNode("Property[@ID=10]")
    If loNode IsNot Nothing Then
      loIDs.Add(loNode.SelectSingleNode("Value").ValueAsInt)
    End If

    'Load array ID values into the ID collection.
    loNode = aoNavigator.SelectSingleNode("Property[@ID=18]/Array")
    If loNode IsNot Nothing Then
      For Each loItem As XPathNavigator In loNode.SelectChildren(XPathNodeType.Element)
        loIDs.Add(loItem.ValueAsInt)
      Next
    End If

    'Convert the string ID values into their corresponding strings.
    For Each lnID As Integer In loIDs
      Select Case lnID
        Case 1 : loNames.Add("HMA")
        Case 2 : loNames.Add("WMA")
        Case 3 : loNames.Add("UTBWC")
        Case 4 : loNames.Add("SMA")
        Case 5 : loNames.Add("SFDR-P")
        Case 6 : loNames.Add("SFDR-I")
        Case 7 : loNames.Add("CIR")
        Case 8 : loNames.Add("CCPR")
        Case 9 : loNames.Add("LVL")
      End Select
    Next

    ' Unknown IDs are dropped. If nothing mapped, the MaterialValues loaded by LoadData are kept
    ' rather than cleared.
    If loNames.Count > 0 Then
      MaterialValues.SetValues(loNames.ToArray)
    End If

    'Load single ID values into the ID collection.
    loIDs.Clear()
    loNames.Clear()
    loNode = aoNavigator.SelectSingleNode("Property[@ID=12]/Array")
    If loNode IsNot Nothing Then
      For Each loItem As XPathNavigator In loNode.SelectChildren(XPathNodeType.Element)
        loIDs.Add(loItem.ValueAsInt)
      Next
    End If

    'Convert the string ID values into their corresponding strings.
    For Each lnID As Integer In loIDs
      ' There is no case for ID 1, so that legacy value is skipped; for example [5, 7] becomes
      ' 18L-CL, CL-12R.
      Select Case lnID
        Case 2 : loNames.Add("48L-36L")
        Case 3 : loNames.Add("36L-24L")
        Case 4 : loNames.Add("24L-12L")
        Case 5 : loNames.Add("18L-CL")
        Case 6 : loNames.Add("12L-CL")
        Case 7 : loNames.Add("CL-12R")
        Case 8 : loNames.Add("CL-18R")
        Case 9 : loNames.Add("12R-24R")
        Case 10 : loNames.Add("24R-36R")
        Case 11 : loNames.Add("36R-48R")
        Case 12 : loNames.Add("12L-12R")
        Case 13 : loNames.Add("24L-24R")
      End Select
    Next

    If loNames.Count > 0 Then
      LaneOffsetValues.SetValues(loNames.ToArray)
    End If

    ' Pre-version-2 files carry no RecentSettings element, so the recent lot is derived from the
    ' first value of each property.
    If lnVersion < 2 Then

      'This is the first read of a filter name template from a previous version.
      RecentDataLotSettings.RouteSystem = RouteSystemValue.GetValue()
      ' For example, RouteNumber 61 with CustomSiteZones "A,B" gives the route name 61A.
      RecentDataLotSettings.RouteName = Properties.ItemAsString(eProperty.RouteNumber).GetValue()
      If CustomSiteZones.Length > 0 Then
        'This custom site zone is based off USSR and is used build the route-name for the data-lot. Its save
        'location is the CustomSiteZones property. In a latter version, a custom zone became much more generic
        'and moved to CustomSiteZone. For backwards compatibility this "site zone" is initialized with the
        'current custom zone. The other CustomSiteZones used for the velocity filter is reverted to default.
        Dim lsLanes() As String = CustomSiteZones.GetValue().Split(","c)
        If lsLanes.Length > 0 Then
          RecentDataLotSettings.RouteName &= lsLanes(0)
        End If
      End If

      If MaterialValues.Length > 0 Then
        RecentDataLotSettings.Material = MaterialValues.GetValue(0)
      End If

      ' Legacy data has no lift choice, so lift 1 is used.
      RecentDataLotSettings.LiftNumber = 1
      ' Custom offsets take precedence over the preset list; "12L-CL,CL-12R" yields 12L-CL.
      If CustomLaneOffsets.Length > 0 Then
        Dim lsLanes() As String = CustomLaneOffsets.GetValue().Split(","c)
        RecentDataLotSettings.CenterlineOffset = lsLanes(0)
      ElseIf LaneOffsetValues.Length > 0 Then
        RecentDataLotSettings.CenterlineOffset = LaneOffsetValues.GetValue(0)
      End If

      If DirectionOfTravel.Length > 0 Then
        RecentDataLotSettings.TravelDirection = DirectionOfTravel.ToString(0)
      End If

    Else
      ' The element paths here must match what Write nests inside RecentSettings.
      RecentDataLotSettings.Read(aoNavigator.SelectSingleNode("RecentSettings/AashtoDataLotInfo"))
      RecentGroupSettings.Read(aoNavigator.SelectSingleNode("RecentSettings/AashtoFilterGroupInfo"))
    End If
  End Sub

  Friend Overrides Sub Write(aoWriter As XmlWriter)
    aoWriter.WriteStartElement("FilterGroupGenerator")
    ' Writing version 2 makes the next Read take the RecentSettings branch instead of rebuilding
    ' from legacy properties.
    aoWriter.WriteAttributeString("Version", "2")
    aoWriter.WriteAttributeString("ID", Key)
    aoWriter.WriteAttributeString("Name", Name)

    LORDATIX.Properties.PropertiesXmlWriter.Write(Properties, aoWriter)

    ' Read expects the AashtoDataLotInfo and AashtoFilterGroupInfo elements inside this wrapper.
    aoWriter.WriteStartElement("RecentSettings")
    RecentDataLotSettings.Write(aoWriter)
    RecentGroupSettings.Write(aoWriter)
    aoWriter.WriteEndElement()

    aoWriter.WriteEndElement()
  End Sub

  Public Overrides Sub CopyTo(aoTarget As FilterNameTemplate)
    MyBase.CopyTo(aoTarget)

    ' DirectCast throws InvalidCastException if the target is a different template type.
    Dim loTarget = DirectCast(aoTarget, FilterNameTemplateAASHTO)
    loTarget.RecentDataLotSettings.CopyFrom(RecentDataLotSettings)
    loTarget.RecentGroupSettings.CopyFrom(RecentGroupSettings)
  End Sub

#End Region


#Region "Friend Methods"

  ''' <summary>
  ''' Rebuilds settings from a group's name according to its folder. Route system and route name
  ''' always come from the recent lot settings, not from the name. Folders other than the three used
  ''' here return Nothing.
  ''' </summary>
  Friend Overrides Function CreateSettings(aoGroup As FilterGroup) As FilterGroupNameInfo

    Dim lsFolderID = aoGroup.FolderID.GetValue()
    Select Case lsFolderID
      Case "541595462CCC47D89DE39A9E2B5EDAB5"

        Dim loResult As New AashtoDataLotInfo
        loResult.RouteSystem = RecentDataLotSettings.RouteSystem
        loResult.RouteName = RecentDataLotSettings.RouteName

        'Find the material.
        For Each lsMaterial In MaterialValues
          Dim lsSearch = $"-{lsMaterial}-"
          If aoGroup.Name.Contains(lsSearch) Then
            loResult.Material = lsMaterial
            Exit For
          End If
        Next

        'Find the lift number
        For lnLiftNumber = 1 To NumberOfLifts.GetValue()
          Dim lsSearch = $"-L{lnLiftNumber}-"
          Dim lsSearch2 = $"-L{lnLiftNumber}"
          If aoGroup.Name.Contains(lsSearch) OrElse aoGroup.Name.Contains(lsSearch2) Then
            loResult.LiftNumber = lnLiftNumber
            Exit For
          End If
        Next

        'Find the centerline offset
        For Each lsOffset In LaneOffsetValues
          Dim lsSearch = $"-{lsOffset}-"
          Dim lsSearch2 = $"-{lsOffset}"
          If aoGroup.Name.Contains(lsSearch) OrElse aoGroup.Name.Contains(lsSearch2) Then
            loResult.CenterlineOffset = lsOffset
            Exit For
          End If
        Next

        ' Custom offsets are searched only when no preset offset matched.
        If String.IsNullOrEmpty(loResult.CenterlineOffset) Then
          Dim lsAll = CustomLaneOffsets.GetValue().Split(","c)
          For Each lsOffset In lsAll
            Dim lsSearch = $"-{lsOffset}-"
            Dim lsSearch2 = $"-{lsOffset}"
            If aoGroup.Name.Contains(lsSearch) OrElse aoGroup.Name.Contains(lsSearch2) Then
              loResult.CenterlineOffset = lsOffset
              Exit For
            End If
          Next
        End If


        'Find the travel direction
        For Each loDen As eTravelDirection In [Enum].GetValues(GetType(eTravelDirection))
          Dim lsSearch = $"-{TravelDirection.ToString(loDen)}"
          If aoGroup.Name.EndsWith(lsSearch, StringComparison.Ordinal) Then
            loResult.TravelDirection = TravelDirection.ToString(loDen)
          End If
        Next

        Return loResult

      Case "1649ECBF6950445BB3F1F50C257E270C"
        Const lsSeparator = "-"c

        ' Lift-folder names are expected as prefix-material-digit: the material lies between the
        ' first and last hyphen.
        Dim lnIndex1 = aoGroup.Name.IndexOf(lsSeparator)
        Dim lnIndex2 = aoGroup.Name.LastIndexOf(lsSeparator)

        Return New AashtoDataLotInfo With
        {
          .RouteSystem = RecentDataLotSettings.RouteSystem,
          .RouteName = RecentDataLotSettings.RouteName,
          .LiftNumber = Int32.Parse(aoGroup.Name.Last, CultureInfo.InvariantCulture),
          .Material = aoGroup.Name.SubstringByIndexes(lnIndex1 + 1, lnIndex2 - 1)
        }

      ' Filter-group names are split as number, space, MMddyy date, space, then the lot text. A
      ' date that fails to parse leaves SelectedDate at its default, and a name with no space is
      ' searched whole for the lift.
      Case "3363BC5ED724437287C205E58D10A277"
        Dim loResult As New AashtoFilterGroupInfo
        Dim lsWorking = aoGroup.Name
        Dim lnIndex = lsWorking.IndexOf(" "c)
        If lnIndex <> -1 Then
          loResult.Number = lsWorking.SubstringByIndexes(0, lnIndex - 1)
          lsWorking = lsWorking.Substring(lnIndex + 1)
          lnIndex = lsWorking.IndexOf(" "c)
          If lnIndex <> -1 Then
            Dim loDate As DateTime
            If DateTime.TryParseExact(lsWorking.SubstringByIndexes(0, lnIndex - 1), "MMddyy",
                                      Globalization.CultureInfo.InvariantCulture, DateTimeStyles.None, loDate) Then
              loResult.SelectedDate = loDate
            End If
            lsWorking = lsWorking.Substring(lnIndex + 1)
          End If
        End If

        For lnLiftNumber = 1 To NumberOfLifts.GetValue()
          Dim lsSearch As String = $"-L{lnLiftNumber}-"
          lnIndex = lsWorking.IndexOf(lsSearch, StringComparison.Ordinal)
          If lnIndex <> -1 Then
            ' For rest text TH61-HMA-L1-12L-CL the marker -L1- sits at index 8. Lift takes the
            ' text through the lift digit (index 10), and the offset starts at index 12, giving
            ' 12L-CL; this assumes a one-digit lift.
            loResult.Lift = lsWorking.SubstringByIndexes(0, lnIndex + 2)
            loResult.CenterlineOffset = lsWorking.Substring(lnIndex + 4)
            Exit For
          End If
        Next

        Return loResult
    End Select

    Return Nothing
  End Function

  ''' <summary>
  ''' The child element name chooses the settings type. Nothing is returned when neither element
  ''' exists or when Read reports failure.
  ''' </summary>
  Friend Overrides Function CreateSettings(aoNavigator As XPathNavigator) As FilterGroupNameInfo
    Dim loResult As FilterGroupNameInfo = Nothing
    Dim loNode = aoNavigator.SelectSingleNode("AashtoDataLotInfo")
    If loNode IsNot Nothing Then
      loResult = New AashtoDataLotInfo
    Else
      loNode = aoNavigator.SelectSingleNode("AashtoFilterGroupInfo")
      If loNode IsNot Nothing Then
        loResult = New AashtoFilterGroupInfo
      End If
    End If

    Return If(loResult IsNot Nothing AndAlso loResult.Read(loNode), loResult, Nothing)
  End Function

#End Region


#Region "Public Methods - Create Groups"

  ''' <summary>
  ''' The lift group (lot settings with offset and direction cleared) is ensured first, then the
  ''' full lot data group. Both are skipped when the settings are invalid.
  ''' </summary>
  Public Sub CreateGroups(aoGroups As FilterGroupCollection, aoNewSettings As AashtoDataLotInfo)
    If aoGroups Is Nothing Then Throw New ArgumentNullException(NameOf(aoGroups))
    If aoNewSettings Is Nothing Then Throw New ArgumentNullException(NameOf(aoNewSettings))

    If aoNewSettings.IsValid Then

      'Create the offset group if it does not exist.
      Dim loNewGroupSettings As New AashtoDataLotInfo(aoNewSettings)
      loNewGroupSettings.CenterlineOffset = ""
      loNewGroupSettings.TravelDirection = ""
      CreateLiftGroup(aoGroups, loNewGroupSettings)

      'Create the lot data group if it does not exist.
      loNewGroupSettings = New AashtoDataLotInfo(aoNewSettings)
      Dim loName = loNewGroupSettings.CreateName
      If Not aoGroups.Contains(loName, "541595462CCC47D89DE39A9E2B5EDAB5") Then
        Dim loGroup As New FilterGroup(loNewGroupSettings)
        loGroup.CanRename.SetValue(False)
        ' The GeneratorID lets the rename overload and CreateFilters find this group again later.
        loGroup.GeneratorID.SetValue(Key)
        loGroup.FolderID.SetValue("541595462CCC47D89DE39A9E2B5EDAB5")
        aoGroups.Add(loGroup)

        ' Recent settings change only when a new lot data group is actually added, not when the
        ' name already exists.
        RecentDataLotSettings.CopyFrom(aoNewSettings)
      End If

    End If
  End Sub

  Private Sub CreateLiftGroup(aoGroups As FilterGroupCollection, aoNewSettings As AashtoDataLotInfo)
    Dim loName = aoNewSettings.CreateName()
    If Not aoGroups.Contains(loName, "1649ECBF6950445BB3F1F50C257E270C") Then
      Dim loGroup As New FilterGroup(aoNewSettings)
      ' Lift groups may be renamed but not deleted, while lot data groups may be deleted but not
      ' renamed.
      loGroup.CanDelete.SetValue(False)
      loGroup.GeneratorID.SetValue(Key)
      loGroup.FolderID.SetValue("1649ECBF6950445BB3F1F50C257E270C")
      aoGroups.Add(loGroup)
    End If
  End Sub

  ''' <summary>
  ''' Renames the lot data group, the filter groups that reference the old lift and offset, and the
  ''' lift group, so that all of them follow the new settings. Both old and new settings must be
  ''' valid, or nothing changes.
  ''' </summary>
  Public Sub CreateGroups(aoGroups As FilterGroupCollection, aoNewSettings As AashtoDataLotInfo, aoOldSettings As AashtoDataLotInfo)
    If aoGroups Is Nothing Then Throw New ArgumentNullException(NameOf(aoGroups))
    If aoNewSettings Is Nothing Then Throw New ArgumentNullException(NameOf(aoNewSettings))
    If aoOldSettings Is Nothing Then Throw New ArgumentNullException(NameOf(aoOldSettings))

    If aoOldSettings.IsValid AndAlso aoNewSettings.IsValid Then
      ' This LINQ query is deferred and is re-evaluated on each use, so later steps see the names
      ' changed by earlier renames.
      Dim loDataLotGroups = (From item In aoGroups Where item.GeneratorID.GetValue() = Key)

      'Rename the lot data group if it exists.
      Dim lsOldGroupName = aoOldSettings.CreateName()
      ' SingleOrDefault throws InvalidOperationException if two of this template's groups in that
      ' folder share the old name.
      Dim loGroup = loDataLotGroups.SingleOrDefault(Function(item) item.FolderID.GetValue() = "541595462CCC47D89DE39A9E2B5EDAB5" AndAlso item.Name = lsOldGroupName)
      If loGroup IsNot Nothing Then
        loGroup.Rename(New AashtoDataLotInfo(aoNewSettings))
        RecentDataLotSettings.CopyFrom(aoNewSettings)
      End If

      Dim loOldGroupSettings As New AashtoDataLotInfo(aoOldSettings)
      loOldGroupSettings.CenterlineOffset = ""
      loOldGroupSettings.TravelDirection = ""
      Dim lsOldLiftName = loOldGroupSettings.CreateName()

      Dim loNewGroupSettings As New AashtoDataLotInfo(aoNewSettings)
      loNewGroupSettings.CenterlineOffset = ""
      loNewGroupSettings.TravelDirection = ""
      Dim lsNewLiftName = loNewGroupSettings.CreateName()

      'Update any existing filters to use the new settings.
      For Each loLiftGroup In loDataLotGroups.Where(Function(item) item.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277")
        Dim loSettings = TryCast(loLiftGroup.GeneratorSettings, AashtoFilterGroupInfo)
        ' Lift is compared with the old lot name with its offset and direction cleared, the same form used for
        ' lift group names. Both the lift and the offset must match for a filter group to be
        ' renamed.
        If loSettings IsNot Nothing AndAlso loSettings.Lift = lsOldLiftName AndAlso
            loSettings.CenterlineOffset = aoOldSettings.CenterlineOffset Then
          Dim loInfo As New AashtoFilterGroupInfo(loSettings) With {.Lift = lsNewLiftName, .CenterlineOffset = aoNewSettings.CenterlineOffset}
          loLiftGroup.Rename(loInfo)
        End If
      Next

      ' If another lot data group still reduces to the old lift name, the old lift group is still
      ' needed, so a new lift group is added. Otherwise the old lift group is renamed in place.
      If lsOldLiftName <> lsNewLiftName Then
        'The lift name has changed so create a new empty lift if necessary and connect the renamed group.
        Dim lbExists = False
        For Each loFilter In loDataLotGroups.Where(Function(item) item.FolderID.GetValue() = "541595462CCC47D89DE39A9E2B5EDAB5")
          Dim loSettings = TryCast(loFilter.GeneratorSettings, AashtoDataLotInfo)
          If loSettings IsNot Nothing Then
            Dim loLotSettings As New AashtoDataLotInfo(loSettings)
            loLotSettings.CenterlineOffset = ""
            loLotSettings.TravelDirection = ""
            If loLotSettings.CreateName = lsOldLiftName Then
              lbExists = True
              Exit For
            End If
          End If
        Next

        If lbExists Then
          CreateLiftGroup(aoGroups, loNewGroupSettings)
        Else
          loGroup = loDataLotGroups.SingleOrDefault(Function(item) item.FolderID.GetValue() = "1649ECBF6950445BB3F1F50C257E270C" AndAlso item.Name = lsOldLiftName)
          loGroup?.Rename(loNewGroupSettings)
        End If
      End If
    End If
  End Sub


  ''' <summary>
  ''' Adds a filter group to the project library when its name is new, and then always builds or
  ''' refreshes its filters. Returns the new group's key, or an empty string if the group already
  ''' existed or the settings are invalid.
  ''' </summary>
  Public Function CreateGroups(aoProject As Project, aoLibraries As FilterLibraryCollection, aoNewSettings As AashtoFilterGroupInfo) As String
    If aoLibraries Is Nothing Then Throw New ArgumentNullException(NameOf(aoLibraries))
    If aoNewSettings Is Nothing Then Throw New ArgumentNullException(NameOf(aoNewSettings))

    Dim loResult = ""
    Dim loChanges = aoLibraries.ProjectLibrary
    Dim loGroup As FilterGroup = Nothing

    If aoNewSettings.IsValid Then
      'Create the new group if it does not exist.
      Dim loTemplate As New AashtoFilterGroupInfo(aoNewSettings)
      Dim lsName = loTemplate.CreateName
      If Not loChanges.Groups.Contains(lsName, "3363BC5ED724437287C205E58D10A277") Then
        loGroup = New FilterGroup(loTemplate)
        loGroup.CanRename.SetValue(True)
        loGroup.FolderID.SetValue("3363BC5ED724437287C205E58D10A277")
        loGroup.GeneratorID.SetValue(Key)
        loChanges.Groups.Add(loGroup)
        RecentGroupSettings.CopyFrom(aoNewSettings)
      End If

      ' Nothing is passed as the old name, so CreateFilters treats the group as new and may assign
      ' its data filter.
      CreateFilters(aoProject, aoLibraries, Nothing, aoNewSettings)

      loResult = If(loGroup Is Nothing, "", loGroup.Key)

    End If

    Return loResult
  End Function


  ''' <summary>
  ''' Renames one of this template's filter groups found by its old name and rebuilds its filters.
  ''' Returns an empty string when the settings are invalid, when no group has that name, or when
  ''' the group belongs to another template.
  ''' </summary>
  Public Function CreateGroups(aoProject As Project, aoLibraries As FilterLibraryCollection, asOldName As String, aoNewSettings As AashtoFilterGroupInfo) As String
    If aoLibraries Is Nothing Then Throw New ArgumentNullException(NameOf(aoLibraries))
    If asOldName Is Nothing Then Throw New ArgumentNullException(NameOf(asOldName))
    If aoNewSettings Is Nothing Then Throw New ArgumentNullException(NameOf(aoNewSettings))

    If Not aoNewSettings.IsValid Then
      Return ""
    End If

    Dim loGroup = aoLibraries.ProjectLibrary.Groups.Find(asOldName, "3363BC5ED724437287C205E58D10A277")
    ' When loGroup is Nothing the comparison yields Nothing, which If treats as False.
    If loGroup?.GeneratorID.GetValue() = Key Then
      loGroup.Rename(aoNewSettings)
      RecentGroupSettings.CopyFrom(aoNewSettings)

      CreateFilters(aoProject, aoLibraries, asOldName, aoNewSettings)

      Return loGroup.Key
    End If

    Return ""
  End Function

#End Region


#Region "Private Methods : Create Filters"

  ''' <summary>
  ''' Looks the group up by its new name, so it must run after the group is added or renamed. The
  ''' steps run in order: override filters, then the data filter key, then the operation filter,
  ''' then links on lot and lift groups.
  ''' </summary>
  Private Sub CreateFilters(aoProject As Project, aoLibraryChanges As FilterLibraryCollection,
                            asOldName As String, aoNewInfo As AashtoFilterGroupInfo)

    Dim lsGroupName = aoNewInfo.CreateName
    Dim loGroup = aoLibraryChanges.ProjectLibrary.Groups.Find(lsGroupName, "3363BC5ED724437287C205E58D10A277")

    CreateOverrideFilters(aoProject.MachineProjects, aoLibraryChanges)
    Dim lsOverrideKey = CreateGetDataFilterKey(aoProject.MachineProjects, aoLibraryChanges)
    ' For a new group with no control-machine data, lsOverrideKey is empty and that empty key is
    ' assigned.
    If loGroup.DataFilterKey.GetValue() <> lsOverrideKey AndAlso String.IsNullOrEmpty(asOldName) Then
      'Do not change for existing groups. This could have been customized by the user.
      loGroup.DataFilterKey.SetValue(lsOverrideKey)
    End If

    Dim loOperationFilter = CreateOperationFilters(aoProject, aoLibraryChanges, asOldName, aoNewInfo)
    If Not loGroup.OperationFilterKeys.Contains(loOperationFilter.Key) Then
      loGroup.OperationFilterKeys.Append(loOperationFilter.Key)
    End If


    ' Lot and lift groups whose name is contained in the filter group's name, such as lift
    ' TH61-HMA-L1 inside a name ending TH61-HMA-L1-12L-CL, get the operation filter as well.
    For Each lGroup In aoLibraryChanges.ProjectLibrary.Groups.Where(
      Function(aoGroup As FilterGroup) String.Equals(aoGroup.GeneratorID.GetValue(), Key, StringComparison.Ordinal))

      Dim lsFolderID = lGroup.FolderID.GetValue()
      If lsFolderID = "541595462CCC47D89DE39A9E2B5EDAB5" OrElse lsFolderID = "1649ECBF6950445BB3F1F50C257E270C" Then
        If lsGroupName.Contains(lGroup.Name) Then
          'This group is part of the group to be created/modified. Ensure the operation filter is used by the group.
          If Not lGroup.OperationFilterKeys.Contains(loOperationFilter.Key) Then
            lGroup.OperationFilterKeys.Append(loOperationFilter.Key)
          End If

        End If
      End If
    Next

  End Sub

  ''' <summary>
  ''' Returns an empty string unless the Control machine exists and has processed files. Otherwise
  ''' it reuses the first data filter carrying this Key, or creates one.
  ''' </summary>
  Private Function CreateGetDataFilterKey(aoMachines As MachineProjectCollection, aoLibraryChanges As FilterLibraryCollection) As String
    Dim loFilter As DataFilter = Nothing
    Dim loLibrary As FilterLibrary = Nothing

    Dim lsKey = ""
    Dim loMachine = aoMachines(eMachineCategory.Control)
    If loMachine?.ProcessedFiles.Count > 0 Then
      loFilter = (From item In aoLibraryChanges.ProjectLibrary.DataFilters Where item.GeneratorID.GetValue() = Key).FirstOrDefault
      If loFilter Is Nothing Then
        loFilter = New DataFilter
        loFilter.GeneratorID.SetValue(Key)
        loFilter.Name.SetValue("Temperature >= 180F")
        ' AddFilter adds the filter across the machines' libraries, and only the Control library
        ' copy then gets the surface-temperature minimum of 180 in temperature units.
        aoLibraryChanges.AddFilter(loFilter, aoMachines)

        If aoLibraryChanges.TryGetValue(eMachineCategory.Control, loLibrary) Then
          With loLibrary.DataFilters.Item(loFilter.Key).ItemAsSingle(eFilterVariable.SurfaceTemperature)
            .MinComparison.SetValue(eComparison.GreaterThanOrEqualTo)
            .MinValue.SetValue(180.0F, eUnit.Temperature)
          End With
        End If

      End If

      lsKey = loFilter.Key
    End If

    Return lsKey
  End Function

  ''' <summary>
  ''' Chooses the operation filter in this order: the old-named filter if this template owns it
  ''' (renamed), then this template's filter already carrying the new name, then a new filter. It
  ''' then fills in design names, offsets and dates.
  ''' </summary>
  Private Function CreateOperationFilters(aoProject As Project, aoLibraryChanges As FilterLibraryCollection,
                                          asOldName As String, aoNewInfo As AashtoFilterGroupInfo) As OperationFilter
    Dim loOperationFilter As OperationFilter = Nothing
    Dim loMachineFilter As OperationFilter
    Dim loLocationFilter As LocationFilter
    Dim loDesignLookup As DynamicTable
    Dim lsStart As String = ""
    Dim lsEnd As String = ""
    Dim lsName As String = aoNewInfo.CreateName
    Dim lnIndex As Integer
    Dim lnOffset As Single
    Dim lsCodes() As String

    loDesignLookup = aoProject.LookupTables.Item(eLookupTable.DesignIDLookupTable)

    If asOldName.IsNotEmpty Then
      loOperationFilter = aoLibraryChanges.ProjectLibrary.OperationFilters(asOldName)
      If loOperationFilter?.GeneratorID = Key Then
        loOperationFilter.Name.SetValue(lsName)
      Else
        loOperationFilter = Nothing
      End If
    End If

    If loOperationFilter Is Nothing Then
      'The recent name has changed. See if it has already been made.
      loOperationFilter = aoLibraryChanges.ProjectLibrary.OperationFilters(lsName)
      If loOperationFilter IsNot Nothing AndAlso loOperationFilter.GeneratorID <> Key Then
        loOperationFilter = Nothing
      End If
    End If

    If loOperationFilter Is Nothing Then
      loOperationFilter = New OperationFilter
      ProjectFactory.InitializeFilter(loOperationFilter, aoProject)
      loOperationFilter.GeneratorID = Key
      loOperationFilter.Name.SetValue(lsName)
    End If

    'Find the site zones of the selected lot from its name.
    Dim lsSites As String = ""
    ' lsSites becomes the text from the second hyphen onward; for A-B-C-D it is -C-D. With fewer
    ' than two hyphens it stays empty, and EndsWith("") then selects every design.
    lnIndex = lsName.IndexOf("-"c)
    If lnIndex <> -1 Then
      lnIndex += 1
      If lnIndex < lsName.Length Then
        lnIndex = lsName.IndexOf("-"c, lnIndex)
        If lnIndex <> -1 Then
          lsSites = lsName.Substring(lnIndex)
        End If
      End If
    End If

    'Find all design names that end with the site-zones of the selected lot.
    Dim loLocations As New List(Of Integer)(loDesignLookup.Count)
    For Each loItem In loDesignLookup
      If loItem.Value.EndsWith(lsSites, StringComparison.CurrentCulture) Then
        loLocations.Add(loItem.Key)
      End If
    Next

    'Add the selected design names to the project operation filter.
    loOperationFilter.DataFilter.ItemAsInt32(eFilterVariable.DesignName).SelectedValues.SetValues(loLocations.ToArray)

    'Set the offset range from the centerline offset.
    lsCodes = aoNewInfo.CenterlineOffset.Split("-"c)
    If lsCodes.Length > 0 Then lsStart = lsCodes(0)
    If lsCodes.Length > 1 Then lsEnd = lsCodes(1)

    Const lsLeft = "L"
    Const lsRight = "R"
    Dim lsCL = "CL"
    loLocationFilter = loOperationFilter.LocationFilters.Inclusion
    ' CL maps to 0. An L suffix gives negative feet and R gives positive feet, so 24L-24R gives
    ' -24 to 24 ft. A code whose number fails to parse, or that has no L or R suffix, leaves that
    ' bound unchanged.
    If lsStart = lsCL Then
      loLocationFilter.OffsetStart.SetValue(0F)
    ElseIf lsStart.EndsWith(lsLeft, StringComparison.Ordinal) Then
      If Single.TryParse(lsStart.SubstringByIndexes(0, lsStart.Length - 2), lnOffset) Then
        loLocationFilter.OffsetStart.SetValue(-lnOffset, eUnit.Feet)
      End If
    ElseIf lsStart.EndsWith(lsRight, StringComparison.Ordinal) Then
      If Single.TryParse(lsStart.SubstringByIndexes(0, lsStart.Length - 2), lnOffset) Then
        loLocationFilter.OffsetStart.SetValue(lnOffset, eUnit.Feet)
      End If
    End If

    If lsEnd = lsCL Then
      loLocationFilter.OffsetStop.SetValue(0F)
    ElseIf lsEnd.EndsWith(lsLeft, StringComparison.Ordinal) Then
      If Single.TryParse(lsEnd.SubstringByIndexes(0, lsEnd.Length - 2), lnOffset) Then
        loLocationFilter.OffsetStop.SetValue(-lnOffset, eUnit.Feet)
      End If
    ElseIf lsEnd.EndsWith(lsRight, StringComparison.Ordinal) Then
      If Single.TryParse(lsEnd.SubstringByIndexes(0, lsEnd.Length - 2), lnOffset) Then
        loLocationFilter.OffsetStop.SetValue(lnOffset, eUnit.Feet)
      End If
    End If
    loLocationFilter.OffsetUseCoordinates.SetValue(False)
    loLocationFilter.OffsetUseStationing.SetValue(True)

    ' The project library gets the filter only once; later calls update the same instance.
    If Not aoLibraryChanges.ProjectLibrary.OperationFilters.Contains(loOperationFilter.Key) Then
      aoLibraryChanges.ProjectLibrary.OperationFilters.Add(loOperationFilter)
    End If

    ' Each machine library gets its own filter under the same key, with offsets copied together
    ' with their units so that feet and zero settings carry over.
    For Each loMachine In aoProject.MachineProjects
      loMachineFilter = Nothing

      If aoLibraryChanges(loMachine.Category).OperationFilters.TryGetValue(loOperationFilter.Key, loMachineFilter) Then
        loMachineFilter.Name.SetValue(lsName)
      Else
        loMachineFilter = aoLibraryChanges.AddFilter(loOperationFilter, loMachine)
      End If

      With loMachineFilter.LocationFilters.Inclusion
        .OffsetStart.SetValue(loLocationFilter.OffsetStart.GetValue(), loLocationFilter.OffsetStart.NumericInfo.Unit.ID)
        .OffsetStop.SetValue(loLocationFilter.OffsetStop.GetValue(), loLocationFilter.OffsetStop.NumericInfo.Unit.ID)
        .OffsetUseCoordinates.SetValue(False)
        .OffsetUseStationing.SetValue(True)
      End With

      ' The time filter is replaced by one for the selected date, so a renamed group no longer
      ' selects its old date.
      loMachineFilter.TimeFilters.Clear()
      Dim loSource As New TimeFilter()
      loSource.Source.SetValue(eTimeFilterSource.SpecificDate)
      loSource.SpecificValue.SetValue(aoNewInfo.SelectedDate)
      loSource.UseMaxValue.SetValue(False)
      loSource.UseMinValue.SetValue(False)
      loMachineFilter.TimeFilters.Add(loSource)
    Next

    Return loOperationFilter
  End Function

  ''' <summary>
  ''' Ensures one override filter per machine ID for each machine that reports more than one ID.
  ''' Existing filters with the same name are left unchanged, and new ones are set in every library
  ''' to select only that ID.
  ''' </summary>
  Private Shared Sub CreateOverrideFilters(aoMachines As MachineProjectCollection, aoLibraryChanges As FilterLibraryCollection)
    Dim loFilter As OverrideFilter
    Dim loMachineIDs As DynamicTable

    For Each loMachine In aoMachines
      loMachineIDs = loMachine.LookupTables.Item(eLookupTable.MachineIDLookupTable)
      If loMachineIDs.Count > 1 Then
        For Each loMachineID In loMachineIDs
          loFilter = aoLibraryChanges.ProjectLibrary.OverrideFilters.Item(loMachineID.Value)
          If loFilter Is Nothing Then
            loFilter = New OverrideFilter()
            loFilter.Name.SetValue(loMachineID.Value)
            aoLibraryChanges.AddFilter(loFilter, aoMachines)

            For Each loLibrary In aoLibraryChanges.Values
              With loLibrary.OverrideFilters(loFilter.Key)
                .Name.SetValue(loMachineID.Value)
                DirectCast(.DataFilter.Parameter(eFilterVariable.MachineID), FilterParameterInt32).SelectedValues.SetValues(New Integer() {loMachineID.Key})
              End With
            Next
          End If
        Next
      End If
    Next

  End Sub
#End Region


#Region "Overrides"

  ''' <summary>
  ''' Deleting one of this template's filter groups removes its same-named operation filter, matched
  ''' case-insensitively, only when exactly one match exists and only from the given library. Groups
  ''' in other folders fall through to the base handling.
  ''' </summary>
  Public Overrides Sub GroupRemoved(aoLibrary As FilterLibrary, aoGroup As FilterGroup)
    If aoLibrary Is Nothing Then Throw New ArgumentNullException(NameOf(aoLibrary))
    If aoGroup Is Nothing Then Throw New ArgumentNullException(NameOf(aoGroup))

    If aoGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
      'Remove the operation filter when the default group is deleted.
      Dim loFilters = aoLibrary.OperationFilters.Where(
        Function(item As OperationFilter) String.Equals(Key, item.GeneratorID, StringComparison.Ordinal) AndAlso
                                          String.Equals(item.Name.GetValue(), aoGroup.Name, StringComparison.OrdinalIgnoreCase)).ToList
      If loFilters.Count = 1 Then
        aoLibrary.OperationFilters.Remove(loFilters(0))
      End If
    Else
      MyBase.GroupRemoved(aoLibrary, aoGroup)
    End If
  End Sub

#End Region


End Class
