' Models the outcome of checking a filter configuration against an expected filter group.
' FilterReviewIssue pairs one issue kind with an optional filter variable and turns it into a
' message. FilterReviewResult gathers those issues in an internal collection, which callers see
' through a read-only view, and it owns one FilterReviewBoundaryResult. That boundary result
' describes the inclusion and exclusion start and stop points and how far each one differs.
' FilterReviewGroup holds the expected group definition under a string key. FilterReviewResult,
' FilterReviewBoundaryResult and FilterReviewGroup keep their values in a private
' PropertyCollection indexed by a private enum, fill it with PropertiesXmlReader and save it with
' PropertiesXmlWriter; the boundary and group classes tag their location values in feet at
' construction and later pass them through UpdateUnits.
Imports System.Collections.ObjectModel
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

''' <summary>
''' Immutable record of one review finding: the issue kind and, when relevant, the filter variable
''' it concerns. Both are fixed at construction and can only be read afterwards.
''' </summary>
Public NotInheritable Class FilterReviewIssue

#Region "Data Members"

    ''' <summary>
    ''' Holds eFilterVariable.Undefined when the issue is built through the one-argument
    ''' constructor.
    ''' </summary>
    Private _Variable As eFilterVariable
    Private _Issue As FilterReviewIssueType

#End Region

#Region "Properties"
    
    Public ReadOnly Property Variable As eFilterVariable
        Get
            Return _Variable
        End Get
    End Property

    Public ReadOnly Property Issue As FilterReviewIssueType
        Get
            Return _Issue
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Used for issues that are not tied to a specific variable. It chains to the two-argument form
    ''' with Undefined as the variable.
    ''' </summary>
    Friend Sub New(aiIssue As FilterReviewIssueType)
        Me.New(aiIssue, eFilterVariable.Undefined)
    End Sub

    ''' <summary>
    ''' Declared Friend, so issues are created only inside this assembly, for example by
    ''' FilterReviewResult.AddIssue.
    ''' </summary>
    Friend Sub New(aiIssue As FilterReviewIssueType, aiVariable As eFilterVariable)
        _Variable = aiVariable
        _Issue = aiIssue
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds the user-facing message by mapping the issue kind to fixed English text. Only
    ''' DefaultNotUsed reads Variable. For example, an issue built with DefaultNotUsed and variable
    ''' V yields FilterVariable.ToString(V) followed by " does not match defaults.".
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case Issue
            Case FilterReviewIssueType.CustomDataFilter
                Return "Custom data filter."
            Case FilterReviewIssueType.CustomOperationFilter
                Return "Custom operation filters."
            Case FilterReviewIssueType.DataLotCount
                Return "Exactly one data lot must be selected."
            Case FilterReviewIssueType.DataLotName
                Return "Selected data lot does not match filter group name."
            ' The variable text comes from FilterVariable.ToString. An issue of this kind built
            ' without a variable passes Undefined to it.
            Case FilterReviewIssueType.DefaultNotUsed
                Return FilterVariable.ToString(Me.Variable) & " does not match defaults."
            Case FilterReviewIssueType.ExclusionFilterAlignment
                Return "Exclusion filter alignment does not match location filter alignment."
            Case FilterReviewIssueType.ExclusionFilterAlignmentFile
                Return "Exclusion filter alignment file does not match location filter alignment file."
            Case FilterReviewIssueType.ExclusionFilterCount
                Return "Multiple exclusion filters."
            Case FilterReviewIssueType.ExclusionFilterLine
                Return "Exclusion filter line does not match location filter line."
            Case FilterReviewIssueType.ExclusionFilterSource
                Return "Exclusion filter source does not match location filter source."
            Case FilterReviewIssueType.ExclusionFilterType
                Return "Exclusion filter type does not match specified type."
            Case FilterReviewIssueType.GroupMissing
                Return "Filter group is missing."
            Case FilterReviewIssueType.LocationFilterOffsets
                Return "Location filter offsets do not match filter group name."
            Case FilterReviewIssueType.LocationExclusionOffsets
                Return "Exclusion filter offsets do not match filter group name."
            Case FilterReviewIssueType.OperationFilterCount
                Return "Exactly one operation filter must be selected."
            Case FilterReviewIssueType.OperationFilterName
                Return "Operation filter name does not match filter group name."
            Case FilterReviewIssueType.TimeFilterCount
                Return "Multiple time filters."
            Case FilterReviewIssueType.TimeFilterName
                Return "Time filter date does not match filter group name."
            ' Undefined, and any kind not listed in this Select, produce an empty string rather
            ' than throwing. A new enum member therefore shows as a blank message until a case is
            ' added here.
            Case FilterReviewIssueType.Undefined
                Return ""
            Case Else
                Return ""
        End Select
    End Function

#End Region

End Class

''' <summary>
''' Holds the measured boundary of a filter: inclusion and exclusion start and stop points, each
''' given as station, northing and easting. For each of those four points it also keeps a difference
''' distance and a flag saying whether that difference was exceeded, plus a free-text comment.
''' </summary>
Public NotInheritable Class FilterReviewBoundaryResult

#Region "Data Members"

    ''' <summary>
    ''' Every value is stored here under an eProperty id. The public properties are typed views into
    ''' this collection, so each getter must use the accessor matching the data type registered in
    ''' the constructor.
    ''' </summary>
    Private _Properties As New PropertyCollection

#End Region

#Region "Properties"

    Private ReadOnly Property Properties As PropertyCollection
        Get
            Return _Properties
        End Get
    End Property

    ''' <summary>
    ''' Stations are single precision, while northings, eastings and distances are double, matching
    ''' the types given to Properties.Add.
    ''' </summary>
    Public ReadOnly Property InclusionStartStation As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.InclusionStartStation)
        End Get
    End Property
    Public ReadOnly Property InclusionStartNorthing As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStartNorthing)
        End Get
    End Property
    Public ReadOnly Property InclusionStartEasting As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStartEasting)
        End Get
    End Property

    Public ReadOnly Property InclusionStopStation As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.InclusionStopStation)
        End Get
    End Property
    Public ReadOnly Property InclusionStopNorthing As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStopNorthing)
        End Get
    End Property
    Public ReadOnly Property InclusionStopEasting As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStopEasting)
        End Get
    End Property

    Public ReadOnly Property ExclusionStartStation As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.ExclusionStartStation)
        End Get
    End Property
    Public ReadOnly Property ExclusionStartNorthing As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStartNorthing)
        End Get
    End Property
    Public ReadOnly Property ExclusionStartEasting As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStartEasting)
        End Get
    End Property

    Public ReadOnly Property ExclusionStopStation As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.ExclusionStopStation)
        End Get
    End Property
    Public ReadOnly Property ExclusionStopNorthing As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStopNorthing)
        End Get
    End Property
    Public ReadOnly Property ExclusionStopEasting As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStopEasting)
        End Get
    End Property

    ''' <summary>
    ''' Set to True in the constructor, so a new result reports each limit as exceeded until a
    ''' caller sets the flag.
    ''' </summary>
    Public ReadOnly Property InclusionStartDifferenceExceeded As TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.InclusionStartDifferenceExceeded)
        End Get
    End Property
    Public ReadOnly Property InclusionStartDifferenceDistance As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStartDifferenceDistance)
        End Get
    End Property

    Public ReadOnly Property InclusionStopDifferenceExceeded As TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.InclusionStopDifferenceExceeded)
        End Get
    End Property
    Public ReadOnly Property InclusionStopDifferenceDistance As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStopDifferenceDistance)
        End Get
    End Property

    Public ReadOnly Property ExclusionStartDifferenceExceeded As TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.ExclusionStartDifferenceExceeded)
        End Get
    End Property
    Public ReadOnly Property ExclusionStartDifferenceDistance As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStartDifferenceDistance)
        End Get
    End Property

    Public ReadOnly Property ExclusionStopDifferenceExceeded As TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.ExclusionStopDifferenceExceeded)
        End Get
    End Property
    Public ReadOnly Property ExclusionStopDifferenceDistance As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStopDifferenceDistance)
        End Get
    End Property

    ''' <summary>
    ''' Comments is the only value this class writes to XML.
    ''' </summary>
    Public ReadOnly Property Comments As TGString
        Get
            Return Properties.ItemAsString(eProperty.Comments)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Registers all twenty-one properties with their names and data types, then seeds the
    ''' defaults. Registration must come first because the getters look values up in the collection,
    ''' and the SetValue and SetUnit calls below go through those getters.
    ''' </summary>
    Public Sub New()
        Properties.Add(eProperty.Comments, "Comments", eDataType.String)
        Properties.Add(eProperty.InclusionStartStation, "InclusionStartStation", eDataType.Single)
        Properties.Add(eProperty.InclusionStartNorthing, "InclusionStartNorthing", eDataType.Double)
        Properties.Add(eProperty.InclusionStartEasting, "InclusionStartEasting", eDataType.Double)
        Properties.Add(eProperty.InclusionStopStation, "InclusionStopStation", eDataType.Single)
        Properties.Add(eProperty.InclusionStopNorthing, "InclusionStopNorthing", eDataType.Double)
        Properties.Add(eProperty.InclusionStopEasting, "InclusionStopEasting", eDataType.Double)
        Properties.Add(eProperty.ExclusionStartStation, "ExclusionStartStation", eDataType.Single)
        Properties.Add(eProperty.ExclusionStartNorthing, "ExclusionStartNorthing", eDataType.Double)
        Properties.Add(eProperty.ExclusionStartEasting, "ExclusionStartEasting", eDataType.Double)
        Properties.Add(eProperty.ExclusionStopStation, "ExclusionStopStation", eDataType.Single)
        Properties.Add(eProperty.ExclusionStopNorthing, "ExclusionStopNorthing", eDataType.Double)
        Properties.Add(eProperty.ExclusionStopEasting, "ExclusionStopEasting", eDataType.Double)
        Properties.Add(eProperty.InclusionStartDifferenceDistance, "InclusionStartDifferenceDistance", eDataType.Double)
        Properties.Add(eProperty.InclusionStartDifferenceExceeded, "InclusionStartDifferenceExceeded", eDataType.Boolean)
        Properties.Add(eProperty.InclusionStopDifferenceDistance, "InclusionStopDifferenceDistance", eDataType.Double)
        Properties.Add(eProperty.InclusionStopDifferenceExceeded, "InclusionStopDifferenceExceeded", eDataType.Boolean)
        Properties.Add(eProperty.ExclusionStartDifferenceDistance, "ExclusionStartDifferenceDistance", eDataType.Double)
        Properties.Add(eProperty.ExclusionStartDifferenceExceeded, "ExclusionStartDifferenceExceeded", eDataType.Boolean)
        Properties.Add(eProperty.ExclusionStopDifferenceDistance, "ExclusionStopDifferenceDistance", eDataType.Double)
        Properties.Add(eProperty.ExclusionStopDifferenceExceeded, "ExclusionStopDifferenceExceeded", eDataType.Boolean)
        ' Difference distances start as NaN rather than 0, so an unmeasured distance cannot be
        ' mistaken for a real zero.
        Me.ExclusionStartDifferenceDistance.SetValue(Double.NaN)
        Me.ExclusionStopDifferenceDistance.SetValue(Double.NaN)
        Me.InclusionStartDifferenceDistance.SetValue(Double.NaN)
        Me.InclusionStopDifferenceDistance.SetValue(Double.NaN)
        ' Paired with the NaN distances, each exceeded flag starts True, so an unset comparison
        ' counts as failing.
        Me.ExclusionStartDifferenceExceeded.SetValue(True)
        Me.ExclusionStopDifferenceExceeded.SetValue(True)
        Me.InclusionStartDifferenceExceeded.SetValue(True)
        Me.InclusionStopDifferenceExceeded.SetValue(True)
        ' Tags the sixteen location values with feet, with conversion off, since they hold no
        ' measured numbers yet.
        Me.UpdateLocationUnits(eUnit.feet, False)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' A null navigator leaves the current values untouched. Otherwise PropertiesXmlReader loads
    ''' the registered properties from the node.
    ''' </summary>
    Friend Sub Read(aoNavigator As XPathNavigator)
        If aoNavigator Is Nothing Then Return
        PropertiesXmlReader.LoadData(Properties, aoNavigator)
    End Sub

    ''' <summary>
    ''' Emits a BoundaryResult element with Version "1" that contains only the Comments value. The
    ''' coordinates, distances and flags are not written by this method.
    ''' </summary>
    Friend Sub Write(aoWriter As XmlWriter)
        aoWriter.WriteStartElement("BoundaryResult")
        aoWriter.WriteAttributeString("Version", 1.ToString)
        PropertiesXmlWriter.Write(Me.Comments, aoWriter)
        aoWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Passes the new location unit with conversion on, whereas the constructor passes feet with
    ''' conversion off.
    ''' </summary>
    Friend Sub UpdateUnits(aoUnits As UnitInformation)
        Me.UpdateLocationUnits(aoUnits.LocationUnit, True)
    End Sub

    ''' <summary>
    ''' Applies one unit to all sixteen location-type values: the stations, northings, eastings and
    ''' difference distances of the four points. abConvert is passed straight to SetUnit. The
    ''' Boolean flags and Comments are not touched.
    ''' </summary>
    Private Sub UpdateLocationUnits(aiUnit As eUnit, abConvert As Boolean)
        Me.InclusionStartEasting.SetUnit(aiUnit, abConvert)
        Me.InclusionStartNorthing.SetUnit(aiUnit, abConvert)
        Me.InclusionStartStation.SetUnit(aiUnit, abConvert)
        Me.InclusionStartDifferenceDistance.SetUnit(aiUnit, abConvert)
        Me.InclusionStopEasting.SetUnit(aiUnit, abConvert)
        Me.InclusionStopNorthing.SetUnit(aiUnit, abConvert)
        Me.InclusionStopStation.SetUnit(aiUnit, abConvert)
        Me.InclusionStopDifferenceDistance.SetUnit(aiUnit, abConvert)
        Me.ExclusionStartEasting.SetUnit(aiUnit, abConvert)
        Me.ExclusionStartNorthing.SetUnit(aiUnit, abConvert)
        Me.ExclusionStartStation.SetUnit(aiUnit, abConvert)
        Me.ExclusionStartDifferenceDistance.SetUnit(aiUnit, abConvert)
        Me.ExclusionStopEasting.SetUnit(aiUnit, abConvert)
        Me.ExclusionStopNorthing.SetUnit(aiUnit, abConvert)
        Me.ExclusionStopStation.SetUnit(aiUnit, abConvert)
        Me.ExclusionStopDifferenceDistance.SetUnit(aiUnit, abConvert)
    End Sub

#End Region

#Region "eProperty Enum"

    ''' <summary>
    ''' Ids are fixed explicitly and are not contiguous: 1, 14, 17, 20, 23 and 26 are unassigned.
    ''' Each value is the id a property is registered and looked up under, so a new member must not
    ''' reuse an assigned number.
    ''' </summary>
    Private Enum eProperty
        InclusionStartStation = 2
        InclusionStartNorthing = 3
        InclusionStartEasting = 4
        InclusionStopStation = 5
        InclusionStopNorthing = 6
        InclusionStopEasting = 7
        ExclusionStartStation = 8
        ExclusionStartNorthing = 9
        ExclusionStartEasting = 10
        ExclusionStopStation = 11
        ExclusionStopNorthing = 12
        ExclusionStopEasting = 13
        Comments = 15
        InclusionStartDifferenceExceeded = 16
        InclusionStartDifferenceDistance = 18
        InclusionStopDifferenceExceeded = 19
        InclusionStopDifferenceDistance = 21
        ExclusionStartDifferenceExceeded = 22
        ExclusionStartDifferenceDistance = 24
        ExclusionStopDifferenceExceeded = 25
        ExclusionStopDifferenceDistance = 27
    End Enum

#End Region

End Class

''' <summary>
''' The expected definition of a filter group: its name, inclusion and exclusion start and stop
''' points as station, northing and easting, an exclusion type and comments. The group is identified
''' by a generated key.
''' </summary>
Public NotInheritable Class FilterReviewGroup

#Region "Data Members"

    ''' <summary>
    ''' Set at construction from ReaderUtils.CreateKey and replaced by Read with the stored key, so
    ''' a round trip through XML keeps the group's identity.
    ''' </summary>
    Private mKey As String
    Private _Properties As New PropertyCollection

#End Region

#Region "Properties"

    ''' <summary>
    ''' The setter is private, so outside code sees only a generated or loaded key.
    ''' </summary>
    Public Property Key() As String
        Get
            Return mKey
        End Get
        Private Set(ByVal value As String)
            mKey = value
        End Set
    End Property

    Private ReadOnly Property Properties As PropertyCollection
        Get
            Return _Properties
        End Get
    End Property
    
    Public ReadOnly Property GroupName() As TGString
        Get
            Return Properties.ItemAsString(eProperty.GroupName)
        End Get
    End Property

    Public ReadOnly Property InclusionStartStation As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.InclusionStartStation)
        End Get
    End Property
    Public ReadOnly Property InclusionStartNorthing As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStartNorthing)
        End Get
    End Property
    Public ReadOnly Property InclusionStartEasting As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStartEasting)
        End Get
    End Property

    Public ReadOnly Property InclusionStopStation As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.InclusionStopStation)
        End Get
    End Property
    Public ReadOnly Property InclusionStopNorthing As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStopNorthing)
        End Get
    End Property
    Public ReadOnly Property InclusionStopEasting As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.InclusionStopEasting)
        End Get
    End Property

    Public ReadOnly Property ExclusionStartStation As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.ExclusionStartStation)
        End Get
    End Property
    Public ReadOnly Property ExclusionStartNorthing As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStartNorthing)
        End Get
    End Property
    Public ReadOnly Property ExclusionStartEasting As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStartEasting)
        End Get
    End Property

    Public ReadOnly Property ExclusionStopStation As TGSingle
        Get
            Return Properties.ItemAsSingle(eProperty.ExclusionStopStation)
        End Get
    End Property
    Public ReadOnly Property ExclusionStopNorthing As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStopNorthing)
        End Get
    End Property
    Public ReadOnly Property ExclusionStopEasting As TGDouble
        Get
            Return Properties.ItemAsDouble(eProperty.ExclusionStopEasting)
        End Get
    End Property

    ''' <summary>
    ''' Backed by a dedicated ExclusionTypeProperty registered in the constructor, so it is fetched
    ''' through the generic ItemAs instead of a typed accessor.
    ''' </summary>
    Public ReadOnly Property ExclusionType As ExclusionTypeProperty
        Get
            Return Properties.ItemAs(Of ExclusionTypeProperty)(eProperty.ExclusionType)
        End Get
    End Property

    Public ReadOnly Property Comments() As TGString
        Get
            Return Properties.ItemAsString(eProperty.Comments)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Registers the fifteen properties, tags the twelve location values in feet without
    ''' conversion, and creates a fresh key. Declared Friend, so code outside the assembly must use
    ''' the constructor that takes units.
    ''' </summary>
    Friend Sub New()
        Properties.Add(eProperty.GroupName, "GroupName", eDataType.String)
        Properties.Add(eProperty.Comments, "Comments", eDataType.String)
        ' Added as a prebuilt ExclusionTypeProperty object rather than by data type. The
        ' ExclusionType getter relies on that concrete type when it calls ItemAs.
        Properties.Add(New ExclusionTypeProperty(eProperty.ExclusionType, "ExclusionType"))
        Properties.Add(eProperty.InclusionStartStation, "InclusionStartStation", eDataType.Single)
        Properties.Add(eProperty.InclusionStartNorthing, "InclusionStartNorthing", eDataType.Double)
        Properties.Add(eProperty.InclusionStartEasting, "InclusionStartEasting", eDataType.Double)
        Properties.Add(eProperty.InclusionStopStation, "InclusionStopStation", eDataType.Single)
        Properties.Add(eProperty.InclusionStopNorthing, "InclusionStopNorthing", eDataType.Double)
        Properties.Add(eProperty.InclusionStopEasting, "InclusionStopEasting", eDataType.Double)
        Properties.Add(eProperty.ExclusionStartStation, "ExclusionStartStation", eDataType.Single)
        Properties.Add(eProperty.ExclusionStartNorthing, "ExclusionStartNorthing", eDataType.Double)
        Properties.Add(eProperty.ExclusionStartEasting, "ExclusionStartEasting", eDataType.Double)
        Properties.Add(eProperty.ExclusionStopStation, "ExclusionStopStation", eDataType.Single)
        Properties.Add(eProperty.ExclusionStopNorthing, "ExclusionStopNorthing", eDataType.Double)
        Properties.Add(eProperty.ExclusionStopEasting, "ExclusionStopEasting", eDataType.Double)
        ' Feet is only a default label here; the public constructor relabels the values right
        ' after.
        Me.UpdateLocationUnits(eUnit.feet, False)
        ' Every new group gets its own key. Read overwrites it for groups loaded from XML.
        Me.Key = ReaderUtils.CreateKey
    End Sub

    ''' <summary>
    ''' Runs the Friend constructor first, then relabels the location values with the caller's
    ''' location unit. Conversion stays off because the values are still unset defaults.
    ''' </summary>
    Public Sub New(ByVal aoUnits As UnitInformation)
        Me.New()
        Me.UpdateLocationUnits(aoUnits.LocationUnit, False)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads the Key attribute before the properties, and the node must carry that attribute:
    ''' SelectSingleNode returns Nothing when it is absent, and reading Value then throws. A null
    ''' navigator is ignored and the generated key is kept.
    ''' </summary>
    Friend Sub Read(aoNavigator As XPathNavigator)
        If aoNavigator Is Nothing Then Return
        Me.Key = aoNavigator.SelectSingleNode("@Key").Value
        PropertiesXmlReader.LoadData(Properties, aoNavigator)
    End Sub

    ''' <summary>
    ''' Writes a FilterReviewGroup element with Version "1" and the Key attribute, followed by every
    ''' registered property. Read can therefore restore both the key and the values.
    ''' </summary>
    Friend Sub Write(aoWriter As XmlWriter)
        aoWriter.WriteStartElement("FilterReviewGroup")
        aoWriter.WriteAttributeString("Version", 1.ToString)
        aoWriter.WriteAttributeString("Key", Me.Key)
        PropertiesXmlWriter.Write(Properties, aoWriter)
        aoWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Converts the twelve location values to the given location unit, with conversion on.
    ''' </summary>
    Friend Sub UpdateUnits(aoUnits As UnitInformation)
        Me.UpdateLocationUnits(aoUnits.LocationUnit, True)
    End Sub

    ''' <summary>
    ''' Only the station, northing and easting values carry units here. GroupName, Comments and
    ''' ExclusionType are left alone.
    ''' </summary>
    Private Sub UpdateLocationUnits(aiUnit As eUnit, abConvert As Boolean)
        Me.InclusionStartEasting.SetUnit(aiUnit, abConvert)
        Me.InclusionStartNorthing.SetUnit(aiUnit, abConvert)
        Me.InclusionStartStation.SetUnit(aiUnit, abConvert)
        Me.InclusionStopEasting.SetUnit(aiUnit, abConvert)
        Me.InclusionStopNorthing.SetUnit(aiUnit, abConvert)
        Me.InclusionStopStation.SetUnit(aiUnit, abConvert)
        Me.ExclusionStartEasting.SetUnit(aiUnit, abConvert)
        Me.ExclusionStartNorthing.SetUnit(aiUnit, abConvert)
        Me.ExclusionStartStation.SetUnit(aiUnit, abConvert)
        Me.ExclusionStopEasting.SetUnit(aiUnit, abConvert)
        Me.ExclusionStopNorthing.SetUnit(aiUnit, abConvert)
        Me.ExclusionStopStation.SetUnit(aiUnit, abConvert)
    End Sub

#End Region

#Region "eProperty Enum"

    ''' <summary>
    ''' Values run consecutively from GroupName = 1, so InclusionStartStation is 2,
    ''' ExclusionStopEasting 13, ExclusionType 14 and Comments 15. Inserting a member in the middle
    ''' shifts every later id.
    ''' </summary>
    Private Enum eProperty
        GroupName = 1
        InclusionStartStation
        InclusionStartNorthing
        InclusionStartEasting
        InclusionStopStation
        InclusionStopNorthing
        InclusionStopEasting
        ExclusionStartStation
        ExclusionStartNorthing
        ExclusionStartEasting
        ExclusionStopStation
        ExclusionStopNorthing
        ExclusionStopEasting
        ExclusionType
        Comments
    End Enum

#End Region

End Class

''' <summary>
''' Collects the outcome of one review: the filter group name, comments on the issues, the list of
''' issues found and one boundary result.
''' </summary>
Public NotInheritable Class FilterReviewResult

#Region "Data Members"

    Private _Properties As New PropertyCollection
    ''' <summary>
    ''' Created once in the constructor and never replaced. UpdateUnits and Write delegate to it.
    ''' </summary>
    Private _BoundaryResult As FilterReviewBoundaryResult
    ''' <summary>
    ''' The list that AddIssue and ClearIssues change. It is not read from or written to XML.
    ''' </summary>
    Private _InternalIssues As Collection(Of FilterReviewIssue)
    ''' <summary>
    ''' Wraps InternalIssues rather than copying it. Callers see additions and clears immediately
    ''' but cannot modify the list themselves.
    ''' </summary>
    Private _FilterIssues As ReadOnlyCollection(Of FilterReviewIssue)

#End Region

#Region "Properties"

    Private ReadOnly Property Properties As PropertyCollection
        Get
            Return _Properties
        End Get
    End Property

    Public ReadOnly Property BoundaryResult As FilterReviewBoundaryResult
        Get
            Return _BoundaryResult
        End Get
    End Property

    Private ReadOnly Property InternalIssues As Collection(Of FilterReviewIssue)
        Get
            Return _InternalIssues
        End Get
    End Property

    Public ReadOnly Property FilterIssues As ReadOnlyCollection(Of FilterReviewIssue)
        Get
            Return _FilterIssues
        End Get
    End Property

    Public ReadOnly Property FilterGroupName As TGString
        Get
            Return Properties.ItemAsString(eProperty.FilterGroupName)
        End Get
    End Property

    Public ReadOnly Property IssuesComments As TGString
        Get
            Return Properties.ItemAsString(eProperty.IssuesComments)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Registers the two properties, then builds the issue list, its read-only wrapper and the
    ''' boundary result.
    ''' </summary>
    Public Sub New()
        Properties.Add(eProperty.FilterGroupName, "FilterGroupName", eDataType.String)
        Properties.Add(eProperty.IssuesComments, "IssuesComments", eDataType.String)
        Me._InternalIssues = New Collection(Of FilterReviewIssue)
        ' InternalIssues must be assigned first, since the wrapper is built around that instance.
        ' Replacing the list later would leave FilterIssues pointing at the old one.
        Me._FilterIssues = New ReadOnlyCollection(Of FilterReviewIssue)(Me.InternalIssues)
        Me._BoundaryResult = New FilterReviewBoundaryResult
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Loads this object's group name and issue comments from the node. A null navigator is
    ''' ignored.
    ''' </summary>
    Friend Sub Read(aoNavigator As XPathNavigator)
        If aoNavigator Is Nothing Then Return
        PropertiesXmlReader.LoadData(Properties, aoNavigator)
    End Sub

    ''' <summary>
    ''' Writes a FilterReviewResult element with Version "1" and its own properties, then the nested
    ''' BoundaryResult element. The issue list is not written.
    ''' </summary>
    Friend Sub Write(aoWriter As XmlWriter)
        aoWriter.WriteStartElement("FilterReviewResult")
        aoWriter.WriteAttributeString("Version", 1.ToString)
        PropertiesXmlWriter.Write(Properties, aoWriter)
        Me.BoundaryResult.Write(aoWriter)
        aoWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Location units live only in the boundary result, so unit changes are forwarded there.
    ''' </summary>
    Friend Sub UpdateUnits(aoUnits As UnitInformation)
        Me.BoundaryResult.UpdateUnits(aoUnits)
    End Sub

    ''' <summary>
    ''' Appends an issue with no variable, which leaves Variable as Undefined. Duplicates are not
    ''' checked, so the same kind can appear more than once.
    ''' </summary>
    Friend Sub AddIssue(aiIssue As FilterReviewIssueType)
        Me.InternalIssues.Add(New FilterReviewIssue(aiIssue))
    End Sub

    ''' <summary>
    ''' Use this overload for DefaultNotUsed, the only kind whose message names the variable.
    ''' </summary>
    Friend Sub AddIssue(aiIssue As FilterReviewIssueType, aiVariable As eFilterVariable)
        Me.InternalIssues.Add(New FilterReviewIssue(aiIssue, aiVariable))
    End Sub

    ''' <summary>
    ''' Empties the list in place. FilterIssues stays the same object and shows the empty list, so
    ''' callers holding it need not fetch it again.
    ''' </summary>
    Friend Sub ClearIssues()
        Me.InternalIssues.Clear()
    End Sub

#End Region

#Region "eProperty Enum"

    ''' <summary>
    ''' Ids are assigned explicitly: FilterGroupName is 1 and IssuesComments is 2.
    ''' </summary>
    Private Enum eProperty
        FilterGroupName = 1
        IssuesComments = 2
    End Enum

#End Region

End Class
