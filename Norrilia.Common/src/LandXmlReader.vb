' Reads LandXML alignment files into an AlignmentFile for the import framework. ParseHeaders looks
' only for the first linear unit in the file. ImportData retrieves the file, runs Read, and stamps
' the result with the file name and importer version. Read builds one Alignment per
' Alignments/Alignment element, turning its start station and station equations into a tree of
' station regions and each CoordGeom element into one Line. Every line, curve and spiral is
' flattened into points in the shared Eastings and Northings buffers, which the base class
' ProcessCoordinates then converts into the line's actual coordinates.
Imports System.Globalization
Imports System.Xml
Imports System.Xml.XPath
Imports System.Threading
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Units
Imports System.Drawing
Imports LORDATIX.Geometry

''' <summary>
''' Provides an alignment reader class reading alignments from xml files.
''' </summary>
Public NotInheritable Class LandXmlReader
  Inherits AlignmentReaderBase

#Region " Private Members "
#Region " Constants "

  ''' <summary>
  ''' Defines the output formatted version of this exporter.
  ''' </summary>
  ''' <remarks>
  ''' 1 Initial alignment import (TFS-689).
  ''' 2 Support unit conversion (TFS-567). Following files are withheld this release (TFS-689):
  ''' + GeoTIF file support
  ''' + Website based file tree
  ''' 3 Support alignments with staEquation definition within a alignment block.
  ''' Added lines 
  '''    + assign a unique name to added lines (TFS-1088) 
  '''    + add backstation and advance on next mapped station with computed place 
  ''' Support parsing of spiral sections
  ''' 4 Imports unit defined in alignment file.
  ''' 5 Imports alignment distance unit from xml file
  ''' </remarks>
  Private Const ciVersion As Integer = 5

#End Region
#Region " Member Variables & Properties "

  ''' <summary>
  ''' Temporary variable storing the Northing of the alignment vertices.
  ''' </summary>
  Private ReadOnly Northings As New FixedList(Of Double)(500) With {.AutoExpand = True}

  ''' <summary>
  ''' Temporary variable storing the Eastings of the alignment vertices.
  ''' </summary>
  Private ReadOnly Eastings As New FixedList(Of Double)(500) With {.AutoExpand = True}

  ''' <summary>
  ''' Parsing result variables (LORDATIX.StringSplitter).
  ''' </summary>
  Private ReadOnly Property SplitterResults() As String() = New String(2) {}

  ''' <summary>
  ''' Space separated coordinate split helper object (LORDATIX.StringPlitter).
  ''' </summary>
  Private ReadOnly Property CoordSplitter() As New StringSplitter(SplitterResults, " "c)

#End Region
#Region " Constructor "

  ''' <summary>
  ''' Creates a new object of this type.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    ' Recorded so callers can tell which importer revision produced an alignment; ImportData also
    ' copies the same constant into each successful result.
    Me.Version = ciVersion
  End Sub

#End Region
#End Region
#Region " Public Methods "

  ''' <summary>
  ''' Imports the data from the specified <paramref name="aFileSource"/> using its file source manager
  ''' <paramref name="aFileSourceManager"/>.
  ''' </summary>
  ''' <param name="aoResult">Contains completion and progress information.</param>
  Public Overrides Sub ImportData(aFileSourceManager As FileSourceManager, aFileSource As FileSource,
                                  aoParameters As AlignmentImportParameters, aoResult As AlignmentImportResult,
                                  aoCancelToken As CancellationToken)
    Dim loStream As IO.Stream = Nothing

    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
    If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
    If aoParameters Is Nothing Then Throw New ArgumentNullException(NameOf(aoParameters))
    If aoResult Is Nothing Then Throw New ArgumentNullException(NameOf(aoResult))

    Try
      ' Reading Result blocks until retrieval finishes; if retrieval does not succeed, nothing is
      ' read and aoResult is left exactly as the caller passed it.
      If aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result = eFileSourceResult.Succeeded Then
        loStream = aFileSource.OpenStream
        Read(loStream, aoParameters, aoResult)

        ' Read leaves Alignment unset both on an exception and on rejected coordinates; only the
        ' untouched None state becomes ReadError, so a Converted result from Read survives.
        If aoResult.Alignment Is Nothing Then
          If aoResult.Result = Readers.eFileImportResult.None Then aoResult.Result = Readers.eFileImportResult.ReadError
        Else
          ' The name set here belongs to the AlignmentFile, not to the individual alignments,
          ' which keep the names given in the XML.
          aoResult.Alignment.Name.SetValue(IO.Path.GetFileName(aFileSource.Paths(0)))
          aoResult.Filename = aFileSource.Paths(0)
          aoResult.ImporterVersion = ciVersion
          aoResult.Result = Readers.eFileImportResult.Read
        End If
      End If
    Catch loEx As Exception
      ' General Exception handling - no better handling possible
      aoResult.Result = Readers.eFileImportResult.ReadError
      aoResult.Exception = loEx
    Finally
      ' Read's XmlReader is created without CloseInput, so the stream opened above is closed only
      ' here.
      If loStream IsNot Nothing Then loStream.Dispose()
    End Try
  End Sub

  Public Overrides Function ParseHeaders(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As AlignmentImportParameters
    Dim loParameters As AlignmentImportParameters = Nothing

    If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))

    Try
      loParameters = New AlignmentImportParameters
      loParameters.DistanceUnitRequired = True
      'Try readin distance unit
      Dim loReader As XPathDocument
      Dim loNavigator As XPathNavigator

      Dim loNamespaceManager As XmlNamespaceManager
      Dim lsXPath As String
      Dim loXMLResult As XPathNavigator

      ' CloseInput makes disposing the XmlReader also close the stream from OpenStream; the parsed
      ' document is kept in memory afterwards.
      Using loStream As XmlReader = XmlReader.Create(aFileSource.OpenStream, New XmlReaderSettings With {.CloseInput = True})
        loReader = New XPathDocument(loStream)
      End Using

      loNavigator = loReader.CreateNavigator()
      ' The namespace of the root element is registered as the "land" prefix, so the lookups below
      ' work whatever namespace URI the file declares.
      loNavigator.MoveToFirstChild()
      loNamespaceManager = New XmlNamespaceManager(loNavigator.NameTable)
      loNamespaceManager.AddNamespace("land", loNavigator.NamespaceURI)
      loNavigator.MoveToFirstChild()

      ' The leading // searches the whole document, so the navigator position does not matter;
      ' only the first unit element carrying a linearUnit attribute is used.
      lsXPath = "(//land:Units/*/@linearUnit)[1]"
      loXMLResult = loNavigator.SelectSingleNode(lsXPath, loNamespaceManager)

      If loXMLResult IsNot Nothing Then
        Select Case loXMLResult.Value
          Case "USSurveyFoot"
            loParameters.DistanceUnit = eUnit.USFoot
          Case "meter"
            loParameters.DistanceUnit = eUnit.Meter
          Case "foot"
            loParameters.DistanceUnit = eUnit.Feet
          Case Else
          'searching only for alignment file distance unit, rest is just interesting information but input parameters unit remains as selected
        End Select
      End If
    Catch loEx As Exception
      ' The exception is only logged; the parameters are still returned, with DistanceUnitRequired
      ' set and the distance unit left unset.
      Instrumentation.AddException(Of LandXmlReader)(loEx)
    End Try

    Return loParameters
  End Function

#End Region
#Region " Private Methods "

  Private Sub Read(aoStream As IO.Stream,
                   aoParameters As AlignmentImportParameters, aoResult As AlignmentImportResult)
    Dim loReader As XPathDocument
    Dim loNavigator As XPathNavigator
    Dim loNamespaceManager As XmlNamespaceManager
    Dim lsXPath As String
    Dim loAlignment As Alignment
    Dim loLine As Line
    Dim loAlignmentFile As AlignmentFile
    Dim loResultNavigator As XPathNavigator
    Dim loRegion As StationRegion
    Dim liRegionIndex As Integer
    Dim lfStart As Double
    Dim lfEnd As Double
    Dim lfTolerance As Double
    Dim loStations As ObservableKeyedCollection(Of String, StationRegion)
    Dim lfBackStation As Double
    Dim lbIsIncreasing As Boolean

    ' One US survey foot in the chosen distance unit, about 0.3048 for meters, is the smallest
    ' station equation change that creates a region; if conversion fails the tolerance is 0, so
    ' every equation passes.
    If Not UnitConversion.ConvertScalar(1.0, lfTolerance, eUnit.USFoot, aoParameters.DistanceUnit) Then lfTolerance = 0

    ' The buffers are instance state shared with AddCoordinates, ReadCurve and ReadSpiral, so
    ' every read must start with them empty.
    Northings.Clear()
    Eastings.Clear()
    loAlignmentFile = New AlignmentFile()
    Try
      Using loStream As XmlReader = XmlReader.Create(aoStream)
        loReader = New XPathDocument(loStream)
      End Using
      loNavigator = loReader.CreateNavigator()
      loNavigator.MoveToFirstChild()
      loNamespaceManager = New XmlNamespaceManager(loNavigator.NameTable)
      loNamespaceManager.AddNamespace("land", loNavigator.NamespaceURI)

      'detail code - left here just for understanding
      loResultNavigator = loNavigator.SelectSingleNode("land:Units/land:Imperial/@directionUnit", loNamespaceManager)
      If loResultNavigator IsNot Nothing Then
        Select Case loResultNavigator.Value
          Case "decimal degrees"
          Case Else
        End Select
      End If

      lsXPath = "land:Alignments/land:Alignment"
      ' Each alignment gets its own buffers, default black colour and width 2, and is named from
      ' its name attribute when present.
      For Each loAlignmentNavigator As XPathNavigator In loNavigator.Select(lsXPath, loNamespaceManager)
        Eastings.Clear()
        Northings.Clear()
        loAlignment = New Alignment
        loAlignment.LineColor.SetValue(Color.Black)
        loAlignment.LineWidth.SetValue(2.0F)
        lsXPath = "@name"
        loResultNavigator = loAlignmentNavigator.SelectSingleNode(lsXPath, loNamespaceManager)
        If loResultNavigator IsNot Nothing Then
          loAlignment.Name.SetValue(loResultNavigator.Value)
        End If

        liRegionIndex = 1

        'create start region
        lfStart = loAlignmentNavigator.SelectSingleNode("@staStart", loNamespaceManager).ValueAsDouble
        loRegion = New StationRegion
        loRegion.Name.SetValue(Languages.Strings.Region & " " & liRegionIndex.ToString(CultureInfo.CurrentCulture))
        ' Back and current station are both staStart, so the first region starts with zero change.
        ' A missing staStart throws and ends the whole read through the catch below.
        loRegion.BackStation.SetValue(lfStart, aoParameters.DistanceUnit)
        loRegion.CurrentStation.SetValue(lfStart, aoParameters.DistanceUnit)
        loRegion.InternalStation.SetValue(loAlignmentNavigator.SelectSingleNode("@staStart", loNamespaceManager).ValueAsDouble, aoParameters.DistanceUnit)
        loAlignment.StationRegions.Add(loRegion)

        'create region from staEquation definition
        For Each loResultNavigator In loAlignmentNavigator.Select("land:StaEquation", loNamespaceManager)
          lfBackStation = loResultNavigator.SelectSingleNode("@staBack", loNamespaceManager).ValueAsDouble
          lfEnd = loResultNavigator.SelectSingleNode("@staAhead", loNamespaceManager).ValueAsDouble
          ' Example in meters: staBack 1000 and staAhead 1000.2 differ by less than 0.3048, so no
          ' region is created.
          If (Math.Abs(lfEnd - lfBackStation) >= lfTolerance) Then
            'Check if alignment is increasing
            Dim loIsIncreasingNavigator As XPathNavigator = loResultNavigator.SelectSingleNode("@staIncrement", loNamespaceManager)
            ' When staIncrement is absent, stationing is taken as increasing.
            If loIsIncreasingNavigator Is Nothing Then
              lbIsIncreasing = True
            Else
              lbIsIncreasing = loIsIncreasingNavigator.Value = "increasing"
            End If
            'Add anchoring point for next region
            Dim loNextRegion = New StationRegion
            loNextRegion.BackStation.SetValue(lfBackStation, aoParameters.DistanceUnit)
            loNextRegion.CurrentStation.SetValue(lfEnd, aoParameters.DistanceUnit)
            loNextRegion.Change.SetValue(lfEnd - lfBackStation, aoParameters.DistanceUnit)
            loNextRegion.InternalStation.SetValue(loResultNavigator.SelectSingleNode("@staInternal", loNamespaceManager).ValueAsDouble, aoParameters.DistanceUnit)
            loNextRegion.IsIncreasing.SetValue(lbIsIncreasing)

            ' Example: back 1000, ahead 1200 adds a subregion under the current top-level region.
            ' Back 1500, ahead 1400 steps stations backwards and starts a new top-level region,
            ' "Region 2", which receives later subregions.
            If lfEnd >= lfBackStation Then
              loStations = loRegion.SubRegions
            Else
              liRegionIndex += 1
              loStations = loAlignment.StationRegions
              loRegion = loNextRegion
            End If
            ' Subregions take the number of the top-level region they belong to, so several
            ' regions can share a name.
            loNextRegion.Name.SetValue(Languages.Strings.Region & " " & liRegionIndex.ToString(CultureInfo.CurrentCulture))
            loStations.Add(loNextRegion)
          End If
        Next

        'load alignment geometry coordinates
        lsXPath = "land:CoordGeom"
        ' Each CoordGeom becomes a separate line built from freshly cleared buffers.
        For Each loCoordGeomNav As XPathNavigator In loAlignmentNavigator.Select(lsXPath, loNamespaceManager)
          Eastings.Clear()
          Northings.Clear()
          loLine = New Line
          lsXPath = "@name"
          loResultNavigator = loCoordGeomNav.SelectSingleNode(lsXPath, loNamespaceManager)
          If loResultNavigator Is Nothing Then
            ' No line name is provided - assign automatically
            loLine.Name.SetValue("Line " & (loAlignment.GeometryCollection.Count + 1).ToString(CultureInfo.CurrentCulture))
          Else
            loLine.Name.SetValue(loResultNavigator.Value)
          End If

          ' A CoordGeom without child elements produces no line at all. Children with other names
          ' are skipped.
          If loCoordGeomNav.MoveToFirstChild Then
            Do
              If loCoordGeomNav.Name = "Line" Then
                ' Start and end are both appended, so consecutive segments sharing a point add
                ' that point twice.
                AddCoordinates(loCoordGeomNav.SelectSingleNode("land:Start", loNamespaceManager).Value)
                AddCoordinates(loCoordGeomNav.SelectSingleNode("land:End", loNamespaceManager).Value)
              ElseIf loCoordGeomNav.Name = "Curve" Then
                ReadCurve(loCoordGeomNav, loNamespaceManager)
              ElseIf loCoordGeomNav.Name = "Spiral" Then
                ReadSpiral(loCoordGeomNav, loNamespaceManager)
              End If
            Loop While loCoordGeomNav.MoveToNext()

            loLine.BeginUpdate()
            ' ProcessCoordinates fills the line's actual coordinate lists from the buffers between
            ' BeginUpdate and EndUpdate; the line is added only when it accepts them.
            If ProcessCoordinates(Eastings, Northings, loLine.ActualEastings,
                                  loLine.ActualNorthings, aoParameters) Then
              loLine.EndUpdate()

              loAlignment.GeometryCollection.Add(loLine.Key, loLine)
            Else
              ' A rejection abandons the whole file: Alignment is never set, so ImportData reports
              ' Converted instead of Read.
              aoResult.Result = Readers.eFileImportResult.Converted ' Coordinates have been rejected
              loLine.EndUpdate()
              Exit Sub
            End If
          End If

        Next

        ' The alignment is added even when none of its CoordGeom elements produced a line.
        loAlignmentFile.Alignments.Add(loAlignment)
      Next

      ' The spatial reference comes from the import parameters, not from the file.
      loAlignmentFile.SpatialReference = aoParameters.SpatialReference

      aoResult.Alignment = loAlignmentFile
    Catch loEx As Exception
      ' General Exception handling - no better handling possible
      Instrumentation.AddException(Of LandXmlReader)(loEx)
      ' Result is not changed here; with Alignment unset, ImportData turns it into ReadError.
      aoResult.Exception = loEx
    End Try
  End Sub

  ''' <summary>
  ''' Approximates an arc by points 0.02 radians apart around the centre, between exact start and
  ''' end points, appending them to the shared buffers.
  ''' </summary>
  Private Sub ReadCurve(aoNavigator As XPathNavigator, aoNSManager As XmlNamespaceManager)
    Dim loResultNavigator As XPathNavigator
    Dim loStartNavigator As XPathNavigator
    Dim loEndNavigator As XPathNavigator
    Dim loCenterPoint As PointD
    Dim loStartPoint As PointD
    Dim lfStartAngle As Double
    Dim loEndPoint As PointD
    Dim lfEndAngle As Double
    Dim lfStep As Double
    Dim lfRadius As Double
    Dim lbIsCW As Boolean

    loResultNavigator = aoNavigator.SelectSingleNode("land:Center", aoNSManager)
    loCenterPoint = ParseCoordinates(loResultNavigator.Value)
    loStartNavigator = aoNavigator.SelectSingleNode("land:Start", aoNSManager)
    loStartPoint = ParseCoordinates(loStartNavigator.Value)
    ' Atan2 takes the northing difference as y and the easting difference as x, giving angles in
    ' the range -π to π.
    lfStartAngle = Math.Atan2(loStartPoint.Y - loCenterPoint.Y, loStartPoint.X - loCenterPoint.X)
    loEndNavigator = aoNavigator.SelectSingleNode("land:End", aoNSManager)
    loEndPoint = ParseCoordinates(loEndNavigator.Value)
    lfEndAngle = Math.Atan2(loEndPoint.Y - loCenterPoint.Y, loEndPoint.X - loCenterPoint.X)
    ' Any rotation other than "cw" is treated as counter-clockwise; a missing rot attribute throws
    ' and ends the read.
    lbIsCW = (aoNavigator.SelectSingleNode("@rot", aoNSManager).Value = "cw")
    loResultNavigator = aoNavigator.SelectSingleNode("@radius", aoNSManager)
    If loResultNavigator Is Nothing Then
      ' Without a radius attribute, the radius is the distance from the start point to the centre.
      lfRadius = GeometryUtils.LineLengthDouble(loStartPoint.X, loStartPoint.Y, loCenterPoint.X, loCenterPoint.Y)
    Else
      lfRadius = loResultNavigator.ValueAsDouble
    End If
    ' Add start and end point for accurate positioning at points (in case of
    ' unconnected lines due to rounding other coordinate values
    AddCoordinates(loStartNavigator.Value)

    If lbIsCW Then
      ' Clockwise walking decreases the angle, so a start below zero and an end above it would
      ' stop the loop at once. Example: start -0.1, end 0.1 becomes start 6.183, which then steps
      ' down to 0.1.
      If (lfStartAngle < 0) AndAlso (lfEndAngle > 0) Then
        lfStartAngle += 2 * Math.PI
      End If
      ' The first step lies 0.02 past the start point, which was already added exactly, and the
      ' loop stops before reaching the end angle.
      lfStep = lfStartAngle - 0.02
      While lfStep > lfEndAngle
        Eastings.Add(loCenterPoint.X + lfRadius * Math.Cos(lfStep))
        Northings.Add(loCenterPoint.Y + lfRadius * Math.Sin(lfStep))
        lfStep -= 0.02
      End While
    Else
      ' Mirror of the clockwise case: an end of -0.1 after a start of 0.1 becomes 6.183, so
      ' increasing angles can reach it.
      If (lfStartAngle > 0) AndAlso (lfEndAngle < 0) Then
        lfEndAngle += 2 * Math.PI
      End If
      lfStep = lfStartAngle + 0.02
      While lfStep < lfEndAngle
        Eastings.Add(loCenterPoint.X + lfRadius * Math.Cos(lfStep))
        Northings.Add(loCenterPoint.Y + lfRadius * Math.Sin(lfStep))
        lfStep += 0.02
      End While
    End If
    ' Add end point
    AddCoordinates(loEndNavigator.Value)
  End Sub

  ''' <summary>
  ''' Samples a clothoid spiral with 50 points placed along the straight direction from its start to
  ''' its end, between the exact start and end points.
  ''' </summary>
  Private Sub ReadSpiral(aoNavigator As XPathNavigator, aoNSManager As XmlNamespaceManager)
    Dim lfLength As Double
    Dim lbStartIsActive As Boolean
    Dim lfRadius As Double
    Dim lfStartAngle As Double
    Dim lfEndAngle As Double
    Dim lfStep As Double
    Dim lfXscale As Double
    Dim lfYscale As Double
    Dim lfAScale As Double
    Dim lfRadialDistance As Double
    Dim loStartPoint As PointD
    Dim loEndPoint As PointD
    Dim lfLambda As Double
    Dim lfCosLambda As Double
    Dim lfSinLambda As Double

    ' Any other spiral type throws, and the catch in Read then abandons the whole file.
    If aoNavigator.SelectSingleNode("@spiType", aoNSManager).Value <> "clothoid" Then
      Throw New NotImplementedException("Only clothoids are supported.")
    End If
    lfLength = aoNavigator.SelectSingleNode("@length", aoNSManager).ValueAsDouble
    ' The finite radius decides the direction of sampling: a finite start radius walks the
    ' parameter downwards, a finite end radius walks it upwards.
    If aoNavigator.SelectSingleNode("@radiusStart", aoNSManager).Value <> "INF" Then
      lbStartIsActive = True
      lfRadius = aoNavigator.SelectSingleNode("@radiusStart", aoNSManager).ValueAsDouble
    ElseIf aoNavigator.SelectSingleNode("@radiusEnd", aoNSManager).Value <> "INF" Then
      lbStartIsActive = False
      lfRadius = aoNavigator.SelectSingleNode("@radiusEnd", aoNSManager).ValueAsDouble
    End If
    loStartPoint = ParseCoordinates(aoNavigator.SelectSingleNode("land:Start", aoNSManager).Value)
    loEndPoint = ParseCoordinates(aoNavigator.SelectSingleNode("land:End", aoNSManager).Value)
    ' λ is the bearing of the chord from start to end, measured like the curve angles, with
    ' northing as y.
    lfLambda = Math.Atan2(loEndPoint.Y - loStartPoint.Y, loEndPoint.X - loStartPoint.X)
    lfCosLambda = Math.Cos(lfLambda)
    lfSinLambda = Math.Sin(lfLambda)
    lfXscale = 0.0
    lfYscale = 0.0
    ' Example: radius 100 and length 50 give sqrt(2·100·50) = 100; the step is 50 / 100 / 50 =
    ' 0.01, and the scale becomes 100 · 0.01 = 1.
    lfAScale = Math.Sqrt(2 * lfRadius * lfLength)
    lfStep = lfLength / lfAScale / 50.0
    lfAScale *= lfStep
    ' With a finite start radius, the parameter runs from 50 steps (0.5 in the example) down
    ' towards 0; otherwise it runs from 0 upwards.
    If lbStartIsActive Then
      lfStartAngle = lfStep * 50.0
      lfStep = -lfStep
    Else
      lfStartAngle = 0.0
    End If
    ' Add start point for accurate positioning at points
    AddCoordinates(aoNavigator.SelectSingleNode("land:Start", aoNSManager).Value)

    ' The running sums of cos(t²) and sin(t²) approximate the Fresnel integrals; multiplying their
    ' magnitude by the scaled step gives the distance from the start point.
    For i As Integer = 0 To 49
      lfEndAngle = lfStartAngle * lfStartAngle
      lfXscale += Math.Cos(lfEndAngle)
      lfYscale += Math.Sin(lfEndAngle)

      lfStartAngle += lfStep
      lfRadialDistance = Math.Sqrt(Math.Pow(lfXscale, 2) + Math.Pow(lfYscale, 2)) * lfAScale

      ' Arguments are northing first, then easting, to match the overload's parameter order.
      AddCoordinates(loStartPoint.Y + lfRadialDistance * lfSinLambda,
                     loStartPoint.X + lfRadialDistance * lfCosLambda)
    Next
    AddCoordinates(aoNavigator.SelectSingleNode("land:End", aoNSManager).Value)
  End Sub

  ''' <summary>
  ''' Appends one computed point. When a buffer is full its capacity doubles, and both buffers
  ''' always grow together.
  ''' </summary>
  Private Sub AddCoordinates(ByVal afNorthing As Double, ByVal afEasting As Double)
    If Eastings.Count = Eastings.Capacity Then Eastings.Resize(2 * Eastings.Capacity)
    Eastings.Add(afEasting)
    If Northings.Count = Northings.Capacity Then Northings.Resize(2 * Northings.Capacity)
    Northings.Add(afNorthing)
  End Sub

  Private Sub AddCoordinates(ByVal asText As String)
    ' Text with fewer than two space-separated values is silently ignored. Otherwise the first
    ' value is the northing and the second the easting.
    If CoordSplitter.Split(asText) <= 1 Then Return
    If Eastings.Count = Eastings.Capacity Then Eastings.Resize(2 * Eastings.Capacity)
    Eastings.Add(Double.Parse(SplitterResults(1), NumberFormatInfo.InvariantInfo))
    If Northings.Count = Northings.Capacity Then Northings.Resize(2 * Northings.Capacity)
    Northings.Add(Double.Parse(SplitterResults(0), NumberFormatInfo.InvariantInfo))
  End Sub

  ''' <summary>
  ''' Returns the point with X as easting and Y as northing from "northing easting" text. Unlike
  ''' AddCoordinates, it does not check the value count.
  ''' </summary>
  Private Function ParseCoordinates(ByVal asText As String) As PointD
    Call CoordSplitter.Split(asText)

    Return New PointD(Double.Parse(SplitterResults(1), NumberFormatInfo.InvariantInfo),
                      Double.Parse(SplitterResults(0), NumberFormatInfo.InvariantInfo))
  End Function

#End Region

End Class
