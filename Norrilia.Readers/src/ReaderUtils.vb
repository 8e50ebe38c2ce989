' Shared helpers for the readers: key creation, lenient JSON parsing, mapping machine types to
' categories, and reading and writing a spatial reference system as an XML element. WriteSRS emits
' that element at version 2 with Authority, Parameters, WellKnownID and Unit children, and both
' ReadSRS overloads read the same layout back. Version 1 elements also pass their well-known ID
' through UpdateSpatialReferenceID1 before lookup. LogException writes through the shared
' LoggerFactory, which discards output until the host assigns a real factory.
Imports System.Xml
Imports System.Xml.XPath
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json.Linq
Imports Microsoft.Extensions.Logging

Imports LORDATIX.Common
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports LORDATIX.GeoFramework
Imports System.Net.Http
Imports TELVORIX.PaveIR.SDK.TaggedDataStorageIO.Net
Imports Norrilia.Languages

''' <summary>
''' Holds only shared members; the private constructor below stops instances from being created.
''' </summary>
Public NotInheritable Class ReaderUtils

    Public Const ciCurrentVersion As Integer = 1

    Private Shared _Signature As Byte() = {137, 84, 68, 83, 13, 10, 26, 10}
    ''' <summary>
    ''' Returns the shared array itself, so a caller that writes into it changes the value for every
    ''' later caller.
    ''' </summary>
    Public Shared ReadOnly Property Signature As Byte()
        Get
            Return _Signature
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the application wide only LoggerFactory instance.
    ''' </summary>
    Public Shared Property LoggerFactory As Microsoft.Extensions.Logging.ILoggerFactory = Microsoft.Extensions.Logging.Abstractions.NullLoggerFactory.Instance

    ''' <summary>
    ''' Private so the class can only be used through its shared members.
    ''' </summary>
    Private Sub New()

    End Sub


    Public Shared Function CreateKey() As String
        ' The "N" format gives 32 hex digits with no hyphens, so each call yields a new key with
        ' no separators.
        Return System.Guid.NewGuid().ToString("N", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function CreateKey(ParamArray asItems As String()) As String
        ' Joins the parts with hyphens, e.g. ("a", "b") gives "a-b"; no parts give an empty
        ' string.
        Return String.Join("-", asItems)
    End Function

    ''' <summary>
    ''' Returns False for null or empty text and for any parse failure, because the function result
    ''' defaults to False; in those cases the ByRef array is left as the caller passed it.
    ''' </summary>
    Friend Shared Function JsonTryParse(ByVal asText As String, ByRef aoJArray As JArray) As Boolean
        If String.IsNullOrEmpty(asText) Then Return False

        Try
            aoJArray = JArray.Parse(asText)

            JsonTryParse = True
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Same contract as the JArray overload, but for a JSON object; text holding an array fails to
    ''' parse here and returns False.
    ''' </summary>
    Friend Shared Function JsonTryParse(ByVal asText As String, ByRef aoJObject As JObject) As Boolean
        If String.IsNullOrEmpty(asText) Then Return False

        Try
            aoJObject = JObject.Parse(asText)

            JsonTryParse = True
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Fills in a category only while it is still NotSet, so a value already stored is never
    ''' overwritten.
    ''' </summary>
    Public Shared Sub UpdateMachineCategory(ByVal aiMachineType As eMachineType, ByVal aoMachineCategory As TGInt32)
        If aoMachineCategory Is Nothing Then Throw New ArgumentNullException(NameOf(aoMachineCategory))

        If aoMachineCategory.GetValue() = eMachineCategory.NotSet Then
            Select Case aiMachineType

                ' These types deliberately leave the category NotSet, as do any types not listed
                ' in this Select.
                Case eMachineType.ElectricDrillingRig,
                     eMachineType.ExternalFiles
                    ' Don't set
                Case eMachineType.ElectricBatchPlant
                    aoMachineCategory.SetValue(eMachineCategory.Paving)
                Case eMachineType.BlueFleet, eMachineType.CTMS,
                     eMachineType.DigiCone, eMachineType.Dodge, eMachineType.Echo,
                     eMachineType.GCS900, eMachineType.Sitewatch,
                     eMachineType.SVETA
                    aoMachineCategory.SetValue(eMachineCategory.RollPass)
                Case eMachineType.CompressorTruck
                    aoMachineCategory.SetValue(eMachineCategory.Drilling)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Uses the same mapping as UpdateSpatialReferenceID1's neighbour UpdateMachineCategory, so a
    ''' change to one list should be made in both; unlisted types give NotSet.
    ''' </summary>
    Public Shared Function MachineTypeToCategory(ByVal aiMachineType As eMachineType) As eMachineCategory
        Select Case aiMachineType

            Case eMachineType.ElectricBatchPlant
                Return eMachineCategory.Paving
            Case eMachineType.BlueFleet, eMachineType.CTMS,
                 eMachineType.DigiCone, eMachineType.Dodge, eMachineType.Echo,
                 eMachineType.GCS900, eMachineType.Sitewatch,
                 eMachineType.SVETA
                Return eMachineCategory.RollPass
            Case eMachineType.CompressorTruck
                Return eMachineCategory.Drilling
            Case Else
                Return eMachineCategory.NotSet
        End Select

    End Function

    ''' <summary>
    ''' Remaps IDs only for the "ESRI" authority and only for the listed values; any other ID or
    ''' authority is returned unchanged. The 103650 to 103653 group rotates by one, e.g. 103653
    ''' becomes 103650.
    ''' </summary>
    Public Shared Function UpdateSpatialReferenceID1(ByVal asAuthority As String, ByVal aiID As Integer) As Integer
        If asAuthority = "ESRI" Then
            Select Case aiID

                Case 103650
                    Return 103651
                Case 103651
                    Return 103652
                Case 103652
                    Return 103653
                Case 103653
                    Return 103650

                Case 103675
                    Return 103678
                Case 103676
                    Return 103679
                Case 103677
                    Return 103680
                Case 103681
                    Return 103676
                Case 103682
                    Return 103675
                Case 103683
                    Return 103677
                Case 103678
                    Return 103681
                Case 103679
                    Return 103682
                Case 103680
                    Return 103683

                Case 106300
                    Return 103600
            End Select
        End If

        Return aiID
    End Function

    ''' <summary>
    ''' Looks up the child element named aName and fills aSRS from it; if that child is absent, aSRS
    ''' keeps the value the caller passed in.
    ''' </summary>
    Public Shared Sub ReadSRS(ByVal aoNavigator As XPathNavigator,
                              ByVal aName As String,
                              ByRef aSRS As SpatialReferenceSystem)
        If aoNavigator Is Nothing Then Throw New ArgumentNullException(NameOf(aoNavigator))

        Dim lSubNav As XPathNavigator
        Dim liVersion As Integer
        Dim lsAuth As String
        Dim liID As Integer

        lSubNav = aoNavigator.SelectSingleNode(aName)
        If lSubNav Is Nothing Then Exit Sub

        ' The element is expected to carry a version attribute and an Authority child, since their
        ' values are read without a null check.
        liVersion = lSubNav.SelectSingleNode("@version").ValueAsInt
        lsAuth = lSubNav.SelectSingleNode("Authority").Value

        ' Only version 1 IDs are remapped; a version of 0 or less sets nothing, leaving aSRS as
        ' passed in before the Unit override below.
        If liVersion = 1 Then
            liID = lSubNav.SelectSingleNode("WellKnownID").ValueAsInt
            ' A WellKnownID of 0 means the system is identified by its Parameters text instead.
            If liID = 0 Then
                aSRS = KnownSpatialReferences.Find(lsAuth, lSubNav.SelectSingleNode("Parameters").Value)
            Else
                liID = UpdateSpatialReferenceID1(lsAuth, liID)
                aSRS = KnownSpatialReferences.Find(lsAuth, liID)
            End If
        ElseIf liVersion > 1 Then
            liID = lSubNav.SelectSingleNode("WellKnownID").ValueAsInt
            If liID = 0 Then
                aSRS = KnownSpatialReferences.Find(lsAuth, lSubNav.SelectSingleNode("Parameters").Value)
            Else
                aSRS = KnownSpatialReferences.Find(lsAuth, liID)
            End If
        End If

        ' A nonzero Unit that differs from the found system's unit produces a copy carrying that
        ' unit, leaving the shared lookup result untouched.
        Dim lSubSubNav As XPathNavigator = lSubNav.SelectSingleNode("Unit")
        If lSubSubNav IsNot Nothing Then
            liID = lSubSubNav.ValueAsInt
            If liID <> 0 AndAlso aSRS IsNot Nothing AndAlso aSRS.Unit <> liID Then
                aSRS = New SpatialReferenceSystem(aSRS, CType(liID, eUnit))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads from the navigator's own position rather than a named child, and returns Nothing for a
    ''' null navigator.
    ''' </summary>
    Public Shared Function ReadSRS(ByVal aoNavigator As XPathNavigator) As SpatialReferenceSystem
        Dim liVersion As Integer
        Dim lsAuth As String
        Dim liID As Integer
        Dim lSubNav As XPathNavigator
        Dim loSRS As SpatialReferenceSystem = Nothing

        If aoNavigator Is Nothing Then Return Nothing

        liVersion = aoNavigator.SelectSingleNode("@version").ValueAsInt
        lsAuth = aoNavigator.SelectSingleNode("Authority").Value

        ' A version of 0 or less leaves loSRS as Nothing, so the Unit step below is skipped and
        ' Nothing is returned.
        If liVersion = 1 Then
            liID = aoNavigator.SelectSingleNode("WellKnownID").ValueAsInt
            If liID = 0 Then
                loSRS = KnownSpatialReferences.Find(lsAuth, aoNavigator.SelectSingleNode("Parameters").Value)
            Else
                liID = UpdateSpatialReferenceID1(lsAuth, liID)
                loSRS = KnownSpatialReferences.Find(lsAuth, liID)
            End If
        ElseIf liVersion > 1 Then
            liID = aoNavigator.SelectSingleNode("WellKnownID").ValueAsInt
            If liID = 0 Then
                loSRS = KnownSpatialReferences.Find(lsAuth, aoNavigator.SelectSingleNode("Parameters").Value)
            Else
                loSRS = KnownSpatialReferences.Find(lsAuth, liID)
            End If
        End If

        lSubNav = aoNavigator.SelectSingleNode("Unit")
        If lSubNav IsNot Nothing Then
            liID = lSubNav.ValueAsInt
            If liID <> 0 AndAlso loSRS IsNot Nothing AndAlso liID <> loSRS.Unit Then
                loSRS = New SpatialReferenceSystem(loSRS, CType(liID, eUnit))
            End If
        End If

        Return loSRS
    End Function


    ''' <summary>
    ''' Writes nothing when aSRS is Nothing, so ReadSRS later finds no element and leaves its target
    ''' unchanged.
    ''' </summary>
    Public Shared Sub WriteSRS(ByVal aoWriter As XmlWriter,
                               ByVal aName As String,
                               ByVal aSRS As SpatialReferenceSystem)
        If aoWriter Is Nothing Then Throw New ArgumentNullException(NameOf(aoWriter))

        If aSRS Is Nothing Then Exit Sub

        aoWriter.WriteStartElement(aName)

        ' Always version 2, so a system written here is read back without the version 1 ID remap.
        aoWriter.WriteAttributeString("version", "2")
        aoWriter.WriteElementString("Authority", aSRS.Authority)
        aoWriter.WriteElementString("Parameters", aSRS.Parameters)
        aoWriter.WriteElementString("WellKnownID", aSRS.WellKnownID.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        ' Written as the unit's numeric value so ReadSRS can read it back with ValueAsInt.
        aoWriter.WriteElementString("Unit", aSRS.Unit.ToString("d"))

        aoWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Creates a logger categorised by T on each call and logs the exception with an empty message.
    ''' </summary>
    Friend Shared Sub LogException(Of T)(aException As System.Exception)
        LoggerFactory.CreateLogger(Of T).LogError(aException, "")
    End Sub
End Class
