' Edits a geometry held as two parallel coordinate arrays, eastings and northings, where index i
' of each forms one point. Each editing method changes both arrays inside one BeginUpdate and
' EndUpdate pair from BatchController. ToDataTable converts the points to a display spatial
' reference and lays them out as table rows. Line keeps the arrays in a property collection in
' metres. When a coordinate array changes, Line either processes the change at once or marks it as
' changed, and raises LocationChanged from ProcessChange.
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Collections
Imports LORDATIX.Properties
Imports LORDATIX.Utilities
Imports LORDATIX.Units
Imports LORDATIX.GeoFramework
Imports System.Globalization
Imports System.Linq
Imports System.ComponentModel
Imports System.Data
Imports System.Xml.XPath
Imports Norrilia.Readers

Public MustInherit Class GeometryBase
    Inherits BatchController

    Public MustOverride ReadOnly Property ActualNorthings As TGDoubleArray
    Public MustOverride ReadOnly Property ActualEastings As TGDoubleArray
    Public MustOverride ReadOnly Property Name As TGString

    Friend MustOverride Sub Write(ByVal aoWriter As XmlWriter)

    ''' <summary>
    ''' Editing methods work on the definition arrays. By default these are the actual arrays, so
    ''' edits change the actual points; a subclass may override them to supply separate arrays.
    ''' </summary>
    Public Overridable ReadOnly Property DefinitionNorthings As TGDoubleArray
        Get
            Return Me.ActualNorthings
        End Get
    End Property
    Public Overridable ReadOnly Property DefinitionEastings As TGDoubleArray
        Get
            Return Me.ActualEastings
        End Get
    End Property

    ''' <summary>
    ''' Inserts a zero placeholder just after aiSelectedIndex in both arrays, then overwrites it
    ''' through SetLocation. With three points and aiSelectedIndex 1, the new point lands at index 2
    ''' and the old index 2 moves to 3; aiSelectedIndex -1 inserts at the front.
    ''' </summary>
    Public Sub InsertLocation(ByVal aiSelectedIndex As Integer, ByVal afEasting As Double, ByVal afNorthing As Double)
        Me.BeginUpdate()

        Dim loList As List(Of Double)
        loList = New List(Of Double)(Me.DefinitionEastings.Length + 1)
        loList.AddRange(Me.DefinitionEastings.GetValues)
        loList.Insert(aiSelectedIndex + 1, 0)
        Me.DefinitionEastings.SetValues(loList.ToArray)

        loList = New List(Of Double)(Me.DefinitionNorthings.Length + 1)
        loList.AddRange(Me.DefinitionNorthings.GetValues)
        loList.Insert(aiSelectedIndex + 1, 0)
        Me.DefinitionNorthings.SetValues(loList.ToArray)

        ' SetLocation opens its own BeginUpdate and EndUpdate inside this outer pair.
        Me.SetLocation(afEasting, afNorthing, aiSelectedIndex + 1)

        Me.EndUpdate()
    End Sub

    ''' <summary>
    ''' Removes the same index from both arrays; an out-of-range index makes List.RemoveAt throw.
    ''' </summary>
    Public Sub RemoveLocation(ByVal aiIndex As Integer)

        Me.BeginUpdate()

        Dim loList As New List(Of Double)(Me.DefinitionEastings.GetValues)
        loList.RemoveAt(aiIndex)
        Me.DefinitionEastings.SetValues(loList.ToArray)

        loList = New List(Of Double)(Me.DefinitionNorthings.GetValues)
        loList.RemoveAt(aiIndex)
        Me.DefinitionNorthings.SetValues(loList.ToArray)

        Me.EndUpdate()
    End Sub

    Public Sub RemoveLocations(ByVal aoIndexes As ICollection(Of Integer))
        If aoIndexes Is Nothing Then Throw New ArgumentNullException("aoIndexes")

        Dim eastings As New List(Of Double)(Me.DefinitionEastings.GetValues())
        Dim northings As New List(Of Double)(Me.DefinitionNorthings.GetValues())

        Me.BeginUpdate()

        ' Removing from the highest index down keeps the lower indexes pointing at the same
        ' points. With five points and indexes {1, 3}, index 3 goes first, then 1. A repeated
        ' index removes two different points, because the second removal hits the point that
        ' shifted into that slot.
        For Each liIndex In aoIndexes.OrderByDescending(Function(x) x)
            eastings.RemoveAt(liIndex)
            northings.RemoveAt(liIndex)
        Next

        ' Each array is written once, after all removals.
        Me.DefinitionEastings.SetValues(eastings.ToArray)
        Me.DefinitionNorthings.SetValues(northings.ToArray)

        Me.EndUpdate()
    End Sub

    Public Sub RemoveAll()
        Me.BeginUpdate()
        Me.DefinitionEastings.Resize(0, False)
        Me.DefinitionNorthings.Resize(0, False)
        Me.EndUpdate()
    End Sub

    ''' <summary>
    ''' afX is stored as the easting and afY as the northing.
    ''' </summary>
    Public Sub SetLocation(ByVal afX As Double, ByVal afY As Double, ByVal aiIndex As Integer)
        Me.BeginUpdate()
        Me.DefinitionEastings.SetValue(afX, aiIndex)
        Me.DefinitionNorthings.SetValue(afY, aiIndex)
        Me.EndUpdate()
    End Sub

    ''' <summary>
    ''' Builds two columns, Y (northing or latitude) then X (easting or longitude). Captions and a
    ''' "format" extended property depend on whether the display system is geographic: six decimals
    ''' for geographic, or one decimal with the distance unit added to the caption for projected.
    ''' Rows are added only when the conversion succeeds; otherwise the table has columns but no
    ''' rows.
    ''' </summary>
    Public Function ToDataTable(ByVal aoStoredSRS As SpatialReferenceSystem, ByVal aoDisplaySRS As FileInitialization) As DataTable
        Dim loTable As DataTable = Nothing
        ' Checked before the Try, so a null display system throws instead of being caught below.
        If (aoDisplaySRS Is Nothing) Then Throw New ArgumentNullException("aoDisplaySRS")
        Try
            Dim lsFormat As String

            loTable = New DataTable
            loTable.Locale = CultureInfo.CurrentCulture
            loTable.Columns.Add("Y", GetType(Double))
            loTable.Columns.Add("X", GetType(Double))

            If aoDisplaySRS.PrimarySRS.IsGeographic Then
                loTable.Columns(0).Caption = Norrilia.Languages.Strings.Latitude
                loTable.Columns(1).Caption = Norrilia.Languages.Strings.Longitude

                lsFormat = "f6" 'microscopic level
            Else
                Dim lsUnit As String = UnitConversion.Units(aoDisplaySRS.DistanceUnit).ToString(UnitFormat.Standard)
                loTable.Columns(0).Caption = Norrilia.Languages.Strings.Northing & lsUnit
                loTable.Columns(1).Caption = Norrilia.Languages.Strings.Easting & lsUnit

                lsFormat = "f1"
            End If
            loTable.Columns(0).ExtendedProperties.Add("format", lsFormat)
            loTable.Columns(1).ExtendedProperties.Add("format", lsFormat)

            Dim loResult As ArrayResult = Utils.ConvertLocations(Me.DefinitionEastings.GetValues(), Me.DefinitionNorthings.GetValues(), aoStoredSRS, aoDisplaySRS.PrimarySRS)

            If loResult.Result = eConversionResult.Success Then
                For liIndex = 0 To Me.DefinitionEastings.UpperBound
                    Dim loRow As DataRow = loTable.Rows.Add
                    loRow(0) = loResult.Y(liIndex)
                    loRow(1) = loResult.X(liIndex)
                Next
            End If

            Return loTable
        Catch
            If loTable IsNot Nothing Then loTable.Dispose()
        Finally
        End Try
    End Function
End Class

''' <summary>
''' Line of points stored in metres, saved as a "Line" element with a lowercase "key" attribute.
''' </summary>
Public NotInheritable Class Line
    Inherits GeometryBase

#Region "Enums"
    Private Enum eProperty As Integer ' PROPERTYORDER. DO NOT REORDER.
        Northings = 1
        Eastings = 2
        Name = 3
        ' ...insert new properties here, update earlier if necessary
        ' Update MaxPropertyID in property PropertiesXMLReader.vb
    End Enum
#End Region

#Region "Properties"
    ''' <summary>
    ''' Assigned in the constructor; Name, ActualNorthings and ActualEastings read their items from
    ''' it by ID.
    ''' </summary>
    Private Property Properties As LORDATIX.Properties.PropertyCollection

    Private msKey As String
    Public Property Key As String
        Get
            Return msKey
        End Get
        Private Set(value As String)
            msKey = value
        End Set
    End Property
    Public Overrides ReadOnly Property Name As TGString
        Get
            Return Me.Properties.ItemAsString(eProperty.Name)
        End Get
    End Property
    Public Overrides ReadOnly Property ActualNorthings As TGDoubleArray
        Get
            Return Me.Properties.ItemAsDoubleArray(eProperty.Northings)
        End Get
    End Property
    Public Overrides ReadOnly Property ActualEastings As TGDoubleArray
        Get
            Return Me.Properties.ItemAsDoubleArray(eProperty.Eastings)
        End Get
    End Property
#End Region

    Friend Sub New()
        Me.Key = ReaderUtils.CreateKey
        Me.Properties = New LORDATIX.Properties.PropertyCollection()
        Me.Properties.Add(eProperty.Eastings, eProperty.Eastings.ToString, eDataType.TGDoubleArray)
        Me.Properties.Add(eProperty.Northings, eProperty.Northings.ToString, eDataType.TGDoubleArray)
        Me.Properties.Add(eProperty.Name, eProperty.Name.ToString, eDataType.TGString)
        ' Both coordinate arrays are given metres as their unit.
        Me.ActualEastings.NumericInfo.InitializeUnits(eUnit.Meter)
        Me.ActualNorthings.NumericInfo.InitializeUnits(eUnit.Meter)

        AddHandler Me.Properties.PropertyChanged, AddressOf Me.Properties_PropertyChanged
    End Sub

    ''' <summary>
    ''' Only coordinate changes are handled; a Name change is ignored. When Ready is True the change
    ''' is processed at once; otherwise Changed is set so it can be handled later.
    ''' </summary>
    Private Sub Properties_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case Me.ActualEastings.Name, Me.ActualNorthings.Name
                If Me.Ready Then
                    Me.ProcessChange()
                    Return
                End If
                Me.Changed = True
        End Select
    End Sub

    Friend Sub Read(ByVal aoXML As XPath.XPathNavigator)
        ' The lowercase key attribute must exist; SelectSingleNode returns Nothing when it is
        ' missing, and reading Value then throws.
        Me.Key = aoXML.SelectSingleNode("@key").Value
        LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.Properties, aoXML)
    End Sub

    Friend Overrides Sub Write(ByVal aoWriter As XmlWriter)
        aoWriter.WriteStartElement("Line")
        aoWriter.WriteAttributeString("key", Me.Key)
        LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)
        aoWriter.WriteEndElement()
    End Sub

    Friend Event LocationChanged(ByVal asKey As String)

    ''' <summary>
    ''' LocationChanged is raised only while AllowNotifications is on; otherwise the change passes
    ''' without an event.
    ''' </summary>
    Protected Overrides Sub ProcessChange()
        If Me.AllowNotifications Then
            RaiseEvent LocationChanged(Me.Key)
        End If
    End Sub
End Class
