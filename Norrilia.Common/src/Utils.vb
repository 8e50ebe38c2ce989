Imports System.IO
Imports System.Drawing
Imports System.Collections.ObjectModel
Imports LORDATIX.GeoFramework
Imports Norrilia.Readers
Imports LORDATIX.Properties
Imports LORDATIX.Geometry
Imports LORDATIX.Units
Imports LORDATIX
Imports LORDATIX.Utility

''' <summary>General purpose static utility functions.</summary>
Public NotInheritable Class Utils

  ''' <summary>
  ''' The private constructor means only the shared members are used and the class is never
  ''' instantiated.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>The product version number.</summary>
  ''' <returns>The version number of the current build.</returns>
  Public Shared Function ProductVersion() As String
    ' This static local caches the formatted version after the first call, so reflection runs
    ' only once per process.
    Static sVersion As String = ""
    If String.IsNullOrEmpty(sVersion) Then

      Dim loVersion As System.Version
      ' GetCallingAssembly reports the assembly of whoever calls first. Because the string is
      ' cached, every later caller gets that first caller's version.
      loVersion = Reflection.Assembly.GetCallingAssembly.GetName().Version
      ' Only Major.Minor.Build is kept and the revision is dropped, so 8.0.1234.5 becomes
      ' "8.0.1234".
      sVersion = String.Format("{0}.{1}.{2}", loVersion.Major, loVersion.Minor, loVersion.Build)
    End If
    Return sVersion
  End Function

  ''' <summary>Splits an assembly key into its segments.</summary>
  ''' <param name="asKey">The key to be split.</param>
  ''' <returns>An array with the values for the segments.</returns>
  Public Shared Function SplitKey(ByVal asKey As String) As String()
    ' An empty string is rejected just like Nothing, and both raise ArgumentNullException.
    If String.IsNullOrEmpty(asKey) Then Throw New ArgumentNullException("asKey")
    ' A key with no hyphen comes back as a one-element array. Consecutive hyphens give empty
    ' segments.
    Return asKey.Split("-"c)
  End Function

  ''' <summary>Creates the date time format string based on the current culture.</summary>
  ''' <returns>The date time format string.</returns>
  Public Shared Function CreateDateTimeFormatString() As String
    Dim lsDateTime As String
    ' Cultures with no PM designator get a 24-hour clock. All others get a 12-hour clock with
    ' the designator.
    If Globalization.CultureInfo.CurrentCulture.DateTimeFormat.PMDesignator.Length = 0 Then
      lsDateTime = "MMM dd, yyyy H:mm"
    Else
      lsDateTime = "MMM dd, yyyy h:mm tt"
    End If
    Return lsDateTime
  End Function


  ''' <summary>
  ''' This is the ground resolution of 256-pixel Web Mercator tiles at the equator: the
  ''' circumference 2π × 6378137 ≈ 40,075,017 m, divided by 2^zoom tiles, divided by 256 pixels.
  ''' Zoom 0 gives about 156,543 m per pixel and zoom 1 about 78,272. There is no latitude
  ''' correction.
  ''' </summary>
  Public Shared Function CalculateMetersPerPixel(aiZoomLevel As Integer) As Double
    Return (2 * Math.PI * 6378137D) / (2 ^ aiZoomLevel) / 256
  End Function

  ''' <summary>Get the dimensions of the sample grid for a specified file.</summary>
  ''' <param name="aoFile">The file.</param>
  ''' <returns>The dimensions of the sample grid.</returns>
  ''' <remarks>TD 2526</remarks>
  Friend Shared Function GetMeshSize(aoFile As DataFile) As SizeF
    ' Height comes from the sample length and width from the sample width, both in meters.
    Dim loDimensions As SizeF = Nothing
    loDimensions.Height = aoFile.SampleLength.GetValue(eUnit.Meters)
    loDimensions.Width = aoFile.SampleWidth.GetValue(eUnit.Meters)
    Return loDimensions
  End Function

  ''' <summary>Extension of IO.Path.GetFileName to remove directory information from a file specification.</summary>
  ''' <param name="asFile">The file specification.</param>
  ''' <returns>The file name without directory information.</returns>
  Public Shared Function RemovePath(ByVal asFile As String) As String
    Return IO.Path.GetFileName(asFile)
  End Function

  ''' <summary>This method applies RemovePath to an array.</summary>
  ''' <param name="asFiles"></param>
  ''' <returns></returns>
  Public Shared Function RemovePath(ByVal asFiles As String()) As String()
    If asFiles Is Nothing Then Throw New ArgumentNullException("asFiles")
    ' The output has the same length as the input, so an empty array gives an empty array.
    Dim lasNames(asFiles.Length - 1) As String
    For liIndex As Integer = 0 To asFiles.Length - 1
      ' A Nothing element stays Nothing. An element with invalid path characters throws
      ' ArgumentException.
      lasNames(liIndex) = IO.Path.GetFileName(asFiles(liIndex))
    Next
    Return lasNames
  End Function


  ''' <summary>Gets a list of non-trivial data sources.</summary>
  Public Shared Function CreateDataList() As IEnumerable(Of eDataSource)
    ' The static collection is filled once, on the first call. ToArray hands each caller a new
    ' array, so callers cannot change the cached list.
    Static msoList As New Collection(Of eDataSource)

    If msoList.Count = 0 Then
      ' Values come in Enum.GetValues order, which is ascending underlying value, and only
      ' NoData is left out.
      For Each leSource As eDataSource In [Enum].GetValues(GetType(eDataSource)).Cast(Of eDataSource)().Distinct()
        If leSource <> eDataSource.NoData Then
          msoList.Add(leSource)
        End If
      Next
    End If
    Return msoList.ToArray
  End Function

  ''' <summary>Updates the status.</summary>
  ''' <param name="aMessage">The message to be sent.</param>
  ''' <remarks>During the transition to CommunityToolkit.Mvvm.Messaging, this function fires for both messaging methodologies.
  ''' eventually, GalaSoft.MvvmLight.Messaging should be deprecated
  ''' </remarks>
  Public Shared Sub UpdateStatus(ByVal aMessage As String)
    ' The same message instance goes through both messengers, so a recipient registered with
    ' either one receives it.
    Dim toMessage As New StatusMessage(aMessage)
    GalaSoft.MvvmLight.Messaging.Messenger.Default.Send(toMessage)
    CommunityToolkit.Mvvm.Messaging.IMessengerExtensions.Send(CommunityToolkit.Mvvm.Messaging.WeakReferenceMessenger.Default, toMessage)
  End Sub

#Region "ConvertLocation"

  ''' <summary>Converts the location from initialization to the other. If projected an attempt is made to convert in
  ''' the most appropriate units.</summary>
  ''' <param name="afX">The X location.</param>
  ''' <param name="afY">The Y location.</param>
  ''' <param name="aoSource">The source initialization.</param>
  ''' <param name="aoTarget">The target initialization.</param>
  ''' <returns>The result of the conversion.</returns>
  Public Shared Function ConvertLocation(ByVal afX As Double, ByVal afY As Double, ByVal aoSource As FileInitialization, ByVal aoTarget As FileInitialization) As ScalarResult
    Dim lsrLocation As ScalarResult = Nothing
    Dim lfX As Double
    Dim lfY As Double
    Dim leUnit As eUnit

    ' When both initializations are Nothing, no conversion is wanted and the input comes back as
    ' Success. When only one is Nothing the result is Failed with no exception set.
    If aoSource Is Nothing AndAlso aoTarget Is Nothing Then
      lsrLocation.X = afX
      lsrLocation.Y = afY
      lsrLocation.Result = eConversionResult.Success
      Return lsrLocation
    ElseIf aoSource Is Nothing OrElse aoTarget Is Nothing Then
      lsrLocation.Result = eConversionResult.Failed
    Else
      ' This is a reference comparison. leUnit is still set so that a target whose distance unit
      ' differs is rescaled below.
      If aoSource.PrimarySRS Is aoTarget.PrimarySRS Then
        leUnit = aoSource.DistanceUnit
        lsrLocation.X = afX
        lsrLocation.Y = afY
        lsrLocation.Result = eConversionResult.Success
      Else
        ' Geographic input is degrees and goes to the projection unchanged. leUnit records that
        ' the projection output is treated as meters.
        If aoSource.PrimarySRS.IsGeographic Then
          lfX = afX
          lfY = afY
          leUnit = eUnit.Meters
        ElseIf aoSource.DistanceUnit = eUnit.Meters Then
          lfX = afX
          lfY = afY
          leUnit = eUnit.Meters
        ElseIf UnitConversion.ConvertScalar(afX, lfX, aoSource.DistanceUnit, eUnit.Meters) AndAlso
         UnitConversion.ConvertScalar(afY, lfY, aoSource.DistanceUnit, eUnit.Meters) Then
          leUnit = eUnit.Meters
        Else
          lsrLocation.Result = eConversionResult.Failed
          lsrLocation.Exception = New ArithmeticException("Unit conversion failed.")
          Return lsrLocation
        End If

        lsrLocation = Projection.ScalarConversion(lfX, lfY, aoSource.PrimarySRS, aoTarget.PrimarySRS)
      End If

      'may need additional conversion
      If lsrLocation.Result = eConversionResult.Success Then
        ' No rescaling is done when the unit is None, already matches the target, or the target
        ' is geographic (degrees).
        If leUnit = eUnit.None OrElse leUnit = aoTarget.DistanceUnit OrElse aoTarget.PrimarySRS.IsGeographic Then
          Return lsrLocation
        ElseIf UnitConversion.ConvertScalar(lsrLocation.X, lsrLocation.X, leUnit, aoTarget.DistanceUnit) AndAlso _
         UnitConversion.ConvertScalar(lsrLocation.Y, lsrLocation.Y, leUnit, aoTarget.DistanceUnit) Then
          Return lsrLocation
        Else
          lsrLocation.Result = eConversionResult.Failed
          lsrLocation.Exception = New ArithmeticException("Unit conversion failed.")
        End If
      End If
    End If
    Return lsrLocation
  End Function

  ''' <summary>Converts the location from initialization to the other. If projected an attempt is made to convert in
  ''' the most appropriate units.</summary>
  ''' <param name="afX">The X location.</param>
  ''' <param name="afY">The Y location.</param>
  ''' <param name="aoSource">The source initialization.</param>
  ''' <param name="aoTarget">The target initialization.</param>
  ''' <returns>The result of the conversion.</returns>
  Public Shared Function ConvertLocation(ByVal afX As Double, ByVal afY As Double, ByVal aoSource As SpatialReferenceSystem, ByVal aoTarget As SpatialReferenceSystem) As ScalarResult
    Dim lsrLocation As ScalarResult = Nothing
    Dim lfX As Double
    Dim lfY As Double
    Dim leUnit As eUnit

    If aoSource Is Nothing AndAlso aoTarget Is Nothing Then
      lsrLocation.X = afX
      lsrLocation.Y = afY
      lsrLocation.Result = eConversionResult.Success
      Return lsrLocation
    ElseIf aoSource Is Nothing OrElse aoTarget Is Nothing Then
      lsrLocation.Result = eConversionResult.Failed
    Else
      ' Unlike the FileInitialization overload, this uses Equals rather than reference identity,
      ' and it takes units from the SRS itself.
      If aoSource.Equals(aoTarget) Then
        leUnit = aoSource.Unit
        lsrLocation.X = afX
        lsrLocation.Y = afY
        lsrLocation.Result = eConversionResult.Success
      Else
        'convert to meters
        If aoSource.IsGeographic Then
          lfX = afX
          lfY = afY
          leUnit = eUnit.Meters
        ElseIf aoSource.Unit = eUnit.Meters Then
          lfX = afX
          lfY = afY
          leUnit = eUnit.Meters
        ElseIf UnitConversion.ConvertScalar(afX, lfX, aoSource.Unit, eUnit.Meters) AndAlso _
         UnitConversion.ConvertScalar(afY, lfY, aoSource.Unit, eUnit.Meters) Then
          leUnit = eUnit.Meters
        Else
          lsrLocation.Result = eConversionResult.Failed
          lsrLocation.Exception = New ArithmeticException("Unit conversion failed.")
          Return lsrLocation
        End If

        lsrLocation = Projection.ScalarConversion(lfX, lfY, aoSource, aoTarget)
      End If

      'additional conversion
      If lsrLocation.Result = eConversionResult.Success Then
        If leUnit = eUnit.None OrElse leUnit = aoTarget.Unit OrElse aoTarget.IsGeographic Then
          Return lsrLocation
        ElseIf UnitConversion.ConvertScalar(lsrLocation.X, lsrLocation.X, leUnit, aoTarget.Unit) AndAlso _
         UnitConversion.ConvertScalar(lsrLocation.Y, lsrLocation.Y, leUnit, aoTarget.Unit) Then
          Return lsrLocation
        Else
          lsrLocation.Result = eConversionResult.Failed
          lsrLocation.Exception = New ArithmeticException("Unit conversion failed.")
        End If
      End If
    End If
    Return lsrLocation
  End Function

#End Region

  ''' <summary>Convert a set of locations to a target projection system, with units also adjusted from meters.</summary>
  ''' <param name="afX">The eastings to convert.</param>
  ''' <param name="afY">The northings to convert.</param>
  ''' <param name="aoFrom">The starting spatial reference system.</param>
  ''' <param name="aoTo">The target spatial reference system.</param>
  ''' <returns>The result of the conversion. The source locations are not altered.</returns>
  Public Shared Function ConvertLocations(ByVal afX() As Double, ByVal afY() As Double, ByVal aoFrom As SpatialReferenceSystem, ByVal aoTo As SpatialReferenceSystem) As ArrayResult
    ' Only aoTo is checked here; aoFrom goes to ArrayConversion as given.
    If aoTo Is Nothing Then Throw New ArgumentNullException("aoTo")

    Dim locations As ArrayResult = Projection.ArrayConversion(afX, afY, aoFrom, aoTo)
    ' Projection output is treated as meters and is rescaled only for a projected target whose
    ' unit is not meters.
    If locations.Result = eConversionResult.Success AndAlso aoTo.Unit <> eUnit.Meters AndAlso Not aoTo.IsGeographic Then
      If Not UnitConversion.ConvertArray(locations.X, eUnit.Meters, aoTo.Unit) OrElse Not UnitConversion.ConvertArray(locations.Y, eUnit.Meters, aoTo.Unit) Then
        locations.Result = eConversionResult.Failed
        ' This path reports ArgumentException, whereas ConvertLocation uses ArithmeticException
        ' for the same failure.
        locations.Exception = New ArgumentException("Unit conversion failed.")
      End If
    End If
    Return locations
  End Function

  ''' <summary>
  ''' With abInPlace True, afX and afY are overwritten. With abInPlace False, this delegates to
  ''' the overload that leaves the inputs alone.
  ''' </summary>
  Friend Shared Function ConvertLocations(ByVal afX() As Double, ByVal afY() As Double, ByVal aoFrom As SpatialReferenceSystem, ByVal aoTo As SpatialReferenceSystem, ByVal abInPlace As Boolean) As ArrayResult
    Dim locations As ArrayResult = Nothing
    If aoTo Is Nothing Then Throw New ArgumentNullException("aoTo")
    If abInPlace Then
      If Projection.ConvertArray(aoFrom, aoTo, afX, afY) Then
        If aoTo.Unit <> eUnit.Meters AndAlso Not aoTo.IsGeographic Then
          If Not UnitConversion.ConvertArray(afX, eUnit.Meters, aoTo.Unit) OrElse Not UnitConversion.ConvertArray(afY, eUnit.Meters, aoTo.Unit) Then
            locations.Result = eConversionResult.Failed
            locations.Exception = New ArgumentException("Unit conversion failed.")
          End If
        End If
        If locations.Exception Is Nothing Then
          ' The result wraps the converted input arrays and is tagged with the target SRS.
          locations = New ArrayResult(afX, afY)
          locations.SpatialReference = aoTo
        End If
      End If
    Else
      locations = ConvertLocations(afX, afY, aoFrom, aoTo)
    End If
    Return locations
  End Function

  ''' <summary>Upsamples a geodesic line to ensure it follows the coordinate system. Always uses Web Mercator intermediary to avoid NaN.</summary>
  ''' <param name="afSourceNorthing">The centerline source northings.</param>
  ''' <param name="afSourceEasting">The centerline source eastings.</param>
  ''' <param name="aoTargetNorthings">The upsampled target northings.</param>
  ''' <param name="aoTargetEastings">The upsampled target eastings.</param>
  ''' <param name="aoSourceSRS">The pojection of the source data.</param>
  ''' <param name="aoTargetSRS">The projection of the upsampled data.</param>
  ''' <returns>Returns whether the upsampling was successful.</returns>
  Public Shared Function UpsampleGeoLine(ByVal afSourceNorthing As Double(), ByVal afSourceEasting As Double(), ByVal aoTargetNorthings As TGDoubleArray, ByVal aoTargetEastings As TGDoubleArray, ByVal aoSourceSRS As SpatialReferenceSystem, ByVal aoTargetSRS As SpatialReferenceSystem) As Boolean
    If aoTargetNorthings Is Nothing Then Throw New ArgumentNullException("aoTargetNorthings")
    If aoTargetEastings Is Nothing Then Throw New ArgumentNullException("aoTargetEastings")
    ' This stays False whenever any projection step fails, and in that case neither target array
    ' is set.
    Dim lbResult As Boolean
    ' Eastings are passed as X and northings as Y. Going to Web Mercator first lets the path
    ' length be measured in meters.
    Dim leolResult As ArrayResult = Projection.ArrayConversion(afSourceEasting, afSourceNorthing, aoSourceSRS, KnownSpatialReferences.WebMercator)
    If leolResult.Result = eConversionResult.Success Then
      ' Lines longer than 1000 Web Mercator meters are densified before reprojection so the
      ' result follows the target system's curvature. The value 1000 is both the threshold and
      ' the spacing passed to UpsamplePath.
      If GeometryUtils.PathLength(leolResult.X, leolResult.Y) > 1000 Then
        Dim lotpTargetLocations As Tuple(Of Double(), Double()) = GeometryUtils.UpsamplePath(leolResult.X, leolResult.Y, 1000)
        leolResult = Projection.ArrayConversion(lotpTargetLocations.Item1, lotpTargetLocations.Item2, KnownSpatialReferences.WebMercator, aoTargetSRS)
        If leolResult.Result = eConversionResult.Success Then
          aoTargetEastings.SetValues(leolResult.X)
          aoTargetNorthings.SetValues(leolResult.Y)
          lbResult = True
        End If
      ElseIf aoSourceSRS Is aoTargetSRS Then
        aoTargetEastings.SetValues(afSourceEasting)
        aoTargetNorthings.SetValues(afSourceNorthing)
        lbResult = True
      Else
        leolResult = Projection.ArrayConversion(leolResult.X, leolResult.Y, KnownSpatialReferences.WebMercator, aoTargetSRS)
        If leolResult.Result = eConversionResult.Success Then
          aoTargetEastings.SetValues(leolResult.X)
          aoTargetNorthings.SetValues(leolResult.Y)
          lbResult = True
        End If
      End If
    End If
    Return lbResult
  End Function

  ''' <summary>
  ''' The order is local then roaming for the current version, then the older version folders from
  ''' newest to oldest.
  ''' </summary>
  Friend Shared Function GetAppDataPaths() As Collection(Of String)
    Dim lsSharedData As String = Path.Combine("The Prisavia Group", "Norrilia 8.0")
    Dim lsPath As String
    Dim loPaths As New Collection(Of String)
    lsPath = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), lsSharedData)
    loPaths.Add(lsPath)

    Dim lsBase As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    lsPath = Path.Combine(lsBase, lsSharedData)
    loPaths.Add(lsPath)

    'VB 6 vs 7 vs 8
    lsPath = Path.Combine(lsBase, "The Prisavia Group\Norrilia 7.0")
    loPaths.Add(lsPath)

    lsPath = Path.Combine(lsBase, "The Prisavia Group\Norrilia 6.0")
    loPaths.Add(lsPath)

    lsPath = Path.Combine(lsBase, "The Prisavia Group\Norrilia 5.2")
    loPaths.Add(lsPath)

    Return loPaths
  End Function

End Class
