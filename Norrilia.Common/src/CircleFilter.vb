' Keeps only the points that lie within a radius of a centre point. The centre, radius and display
' flags are stored as typed properties, which the readers fill from XML and Write saves back. The
' centre is held in the filter's own spatial reference, and each Filter overload converts it into
' the reference of the incoming coordinates before testing any point. One overload tests squared
' distances in managed code. The other two hand the coordinates to a native circle search; the
' view overload then maps the returned positions back onto its index list.
Option Strict On
Imports LORDATIX.GeoFramework
Imports LORDATIX.PropertiesExtensions
Imports Norrilia.Languages.Strings
Imports Norrilia.Readers
Imports System.Xml.XPath
Imports LORDATIX.Properties
Imports LORDATIX.Units

Public NotInheritable Class CircleFilter
    Inherits FilterBase

    Private Enum eProperty
        CenterEasting = 2
        CenterNorthing
        Radius
        IsApplicable
        Name
        IsSelected
        Variable
    End Enum

#Region "Variables"

    ''' <summary>
    ''' Reference system that CenterEasting and CenterNorthing are expressed in. It is the source
    ''' reference for every centre conversion, and it is also compared in Matches and saved by
    ''' Write.
    ''' </summary>
    Private _SpatialReference As SpatialReferenceSystem

#End Region

#Region "Properties"

    Public ReadOnly Property CenterEasting As TGDouble
        Get
            Return Me.Properties.ItemAsDouble(eProperty.CenterEasting)
        End Get
    End Property

    Public ReadOnly Property CenterNorthing As TGDouble
        Get
            Return Me.Properties.ItemAsDouble(eProperty.CenterNorthing)
        End Get
    End Property

    Public ReadOnly Property Radius As TGSingle
        Get
            Return Me.Properties.ItemAsSingle(eProperty.Radius)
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
    ''' Only a strictly positive radius counts as configured; a radius of zero or less leaves the
    ''' filter unconfigured.
    ''' </summary>
    Public Overrides ReadOnly Property IsConfigured() As Boolean
        Get
            Return Radius.GetValue() > 0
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

    Private Property SpatialReference() As SpatialReferenceSystem
        Get
            Return Me._SpatialReference
        End Get
        Set(aoSRS As SpatialReferenceSystem)
            Me._SpatialReference = aoSRS
        End Set
    End Property

#End Region

#Region "Functions"

    ''' -----------------------------------------------------------------------------------------------------------
    ''' <summary>Used by readers only</summary>
    ''' -----------------------------------------------------------------------------------------------------------
    Friend Sub New()
        '
        ' The name of the property and the first part of its label should be the same (space free)
        Me.Properties.Add(eProperty.CenterEasting, "CenterEasting", eDataType.Double)
        Me.Properties.Add(eProperty.CenterNorthing, "CenterNorthing", eDataType.Double)
        Me.Properties.Add(eProperty.Radius, "Radius", eDataType.Single)
        Me.Properties.Add(eProperty.IsApplicable, "IsApplicable", eDataType.Boolean)
        Me.Properties.Add(eProperty.Name, "Name", eDataType.String)
        Me.Properties.Add(eProperty.IsSelected, "IsSelected", eDataType.Boolean)
        Me.Properties.Add(New FilterVariable(eProperty.Variable, "Variable"))
        '
        Me.Properties.AllowNotifications = False
        ' With notifications off, fixing the variable kind and the units does not raise change
        ' notifications while the object is still being built.
        Me.Variable.SetValue(eFilterVariable.Circle)
        Me.CenterEasting.NumericInfo.InitializeUnits(eUnit.Meters)
        Me.CenterNorthing.NumericInfo.InitializeUnits(eUnit.Meters)
        Me.Radius.NumericInfo.InitializeUnits(eUnit.Meters, eUnit.Minutes, eUnit.Meters)
        Me.Properties.AllowNotifications = True
    End Sub

    Public Sub New(aoSRS As SpatialReferenceSystem)
        Me.New()
        Me.SpatialReference = aoSRS
    End Sub

    ''' <summary>
    ''' The copy is built with the reader constructor, so its reference system starts as Nothing
    ''' until CopyTo sets anything on it.
    ''' </summary>
    Friend Overrides Function Copy(abUseNewKeys As Boolean) As FilterBase
        '
        Dim loCopy As New CircleFilter()
        '
        Me.CopyTo(loCopy, abUseNewKeys)
        '
        Return loCopy
        '
    End Function

    Friend Overrides Sub Read(aoXML As XPathNavigator, abReadKey As Boolean)
        '
        ' Filter key, which defines the filter's modes
        If abReadKey Then
            Dim loFilterMode As XPathNavigator = aoXML.SelectSingleNode("@Key")
            ' A missing Key attribute leaves the current key unchanged.
            If loFilterMode IsNot Nothing Then Me.Key = loFilterMode.Value
        End If
        '
        PropertiesXmlReader.LoadData(Me.Properties, aoXML)
        '
        ReaderUtils.ReadSRS(aoXML, "SpatialReference", Me.SpatialReference)
        '
        Me.AllowEvents = False
        ' Validate runs with events suppressed so that loading does not raise them; here it only
        ' marks the filter valid.
        Me.Validate()
        Me.AllowEvents = True
        '
    End Sub

    Friend Overrides Sub Write(aoWriter As System.Xml.XmlWriter)
        '
        aoWriter.WriteStartElement("Filter")
        aoWriter.WriteAttributeString("Version", "1")
        '
        PropertiesXmlWriter.Write(Me.Properties, aoWriter)
        '
        ReaderUtils.WriteSRS(aoWriter, "SpatialReference", Me.SpatialReference)
        '
        aoWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Narrows indexes in place to the entries whose point lies inside the circle, reading dataX
    ''' and dataY at each index value. An empty list returns True at once, and a failed centre
    ''' conversion returns False with the list untouched.
    ''' </summary>
    Public Overloads Function Filter(dataX As IReadOnlyList(Of Double), dataY As IReadOnlyList(Of Double), aoSRS As SpatialReferenceSystem, indexes As LORDATIX.Collections.FixedList(Of Integer)) As Boolean

        If indexes.Count = 0 Then Return True

        Dim loResult As ScalarResult = Utils.ConvertLocation(Me.CenterEasting.GetValue(), Me.CenterNorthing.GetValue(), Me.SpatialReference, aoSRS)

        If loResult.Result <> eConversionResult.Success Then
            Return False
        End If

        ' The radius is read in meters and squared, so each point is tested on squared distance
        ' without a square root, and points exactly on the circle are kept. Example: radius 5
        ' gives 25, and a point offset by (3, 4) has d2 = 25, so it stays.
        Dim r As Double = Me.Radius.GetValue(eUnit.Meters)
        ' performance improvement.
        r = r * r

        ' The segment is taken before Truncate(0), so the loop visits the indexes present on entry
        ' while the survivors are appended back to the emptied list in their original order.
        Dim c = indexes.AsSegment()
        indexes.Truncate(0)

        For Each i In c

            Dim dx As Double = dataX(i) - loResult.X
            Dim dy As Double = dataY(i) - loResult.Y
            Dim d2 As Double = dx * dx + dy * dy

            If d2 <= r Then
                indexes.UnsafeAdd(i)
            End If
        Next


        Return True

    End Function

    ''' <summary>
    ''' Locations are fetched for the matched indexes and the centre is converted to their
    ''' reference. The native search then reduces the list to the points inside. A failed centre
    ''' conversion returns False with the list untouched; a native result other than 1 clears the
    ''' list.
    ''' </summary>
    Friend Overrides Function Filter(aoView As MachineDataView, aoMatchedIndexes As LORDATIX.Collections.FixedList(Of Integer), aoFilterInputs As FilterInputs) As Boolean

        '
        If aoView Is Nothing Then Throw New ArgumentNullException("aoView")
        If aoMatchedIndexes Is Nothing Then Throw New ArgumentNullException("aoMatchedIndexes")
        '
        Dim liCount As Integer
        Dim liMatches() As Integer
        Dim laCenter(1) As Double
        '
        Dim loError As New FortranEvent()
        Dim laIndex() As Integer
        '
        Dim liResult As Integer
        Dim i As Integer
        '
        Dim loReturnLocations As ArrayResult = aoView.GetLocations(aoMatchedIndexes.AsSegment(), Nothing)
        Dim loCenterResult = Utils.ConvertLocation(Me.CenterEasting.GetValue, Me.CenterNorthing.GetValue, Me.SpatialReference, loReturnLocations.SpatialReference)
        If loCenterResult.Result <> eConversionResult.Success Then Return False
        laCenter(0) = loCenterResult.X
        laCenter(1) = loCenterResult.Y
        '

        laIndex = aoMatchedIndexes.SourceArray
        ReDim liMatches(laIndex.Length - 1)
        '
        Try

            liResult = NativeMethods.find_points_in_circle(aoMatchedIndexes.Count,
                                                    Me.Radius.GetValue(eUnit.Meters),
                                                    laCenter, loReturnLocations.X, loReturnLocations.Y,
                                                    liCount, liMatches,
                                                    loError)
        Catch e As Exception
            ' An exception is logged and not rethrown, and liResult stays 0, so the call is
            ' treated as a failed search below: the list is cleared and the error is logged.
            Instrumentation.AddException(Of CircleFilter)(e)
        End Try

        If liResult = 1 Then
            If liCount = 0 Then
                aoMatchedIndexes.Clear()
            ElseIf liCount <> aoMatchedIndexes.Count Then
                ' liMatches holds zero-based positions within the matched list, so each surviving
                ' index is moved to the front and the list is then truncated. Example: indexes 10,
                ' 20, 30 with matches 0 and 2 become 10, 30. When every point matched, the list is
                ' left as it is.
                For i = 0 To liCount - 1
                    laIndex(i) = laIndex(liMatches(i))
                Next
                aoMatchedIndexes.Truncate(liCount)
            End If
            '
            Return True
        Else
            aoMatchedIndexes.Clear()
            Instrumentation.LogError(loError, GetType(CircleFilter))
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs the native search over whole coordinate arrays and returns how many points fell inside,
    ''' with their positions written to aiMatches. It returns 0 when the centre cannot be converted.
    ''' </summary>
    Friend Overloads Function Filter(ByVal afX() As Double, ByVal afY() As Double, aoSRS As SpatialReferenceSystem, aiMatches() As Integer) As Integer
        '
        Dim liMatchCount As Integer
        Dim laCenter(1) As Double
        '
        Dim loError As New FortranEvent()
        '
        Dim loCenterResult = Utils.ConvertLocation(Me.CenterEasting.GetValue, Me.CenterNorthing.GetValue, Me.SpatialReference, aoSRS)
        If loCenterResult.Result <> eConversionResult.Success Then Return 0
        laCenter(0) = loCenterResult.X
        laCenter(1) = loCenterResult.Y
        '
        Try
            Call NativeMethods.find_points_in_circle(afX.Length,
                                                    Me.Radius.GetValue(eUnit.Meters),
                                                    laCenter, afX, afY,
                                                    liMatchCount, aiMatches,
                                                    loError)
        Catch e As Exception
            ' The exception is logged and not rethrown; the count returned is then whatever
            ' liMatchCount holds.
            Instrumentation.AddException(Of CircleFilter)(e)
        End Try
        '
        Return liMatchCount
        '
    End Function

    ''' <summary>
    ''' Two circle filters match when the centre, the radius and the reference system agree; name
    ''' and flags are not compared. A non-null argument that is not a CircleFilter makes CType throw
    ''' InvalidCastException.
    ''' </summary>
    Friend Overrides Function Matches(ByVal aoComparison As FilterBase) As Boolean
        '
        If aoComparison Is Nothing Then Return False
        '
        Dim loComparison As CircleFilter = CType(aoComparison, CircleFilter)
        '
        If Not Me.CenterEasting.ValueMatches((loComparison.CenterEasting)) Then Return False
        If Not Me.CenterNorthing.ValueMatches((loComparison.CenterNorthing)) Then Return False
        If Not Me.Radius.ValueMatches((loComparison.Radius)) Then Return False
        '
        If Not Me.SpatialReference.Equals(loComparison.SpatialReference) Then Return False
        '
        Return True
        '
    End Function

    ''' <summary>
    ''' No rule is checked here, so every circle filter is reported valid; the radius is tested by
    ''' IsConfigured instead.
    ''' </summary>
    Protected Overrides Sub Validate()
        Me.IsValid = True

    End Sub
#End Region

End Class
