' Holds the application's user settings and reads and writes them as XML in the application data
' folders. LoadOptions is the entry point: it deserializes the first Options.xml it finds and
' fills in defaults for anything empty or invalid. It then builds CurrentUnits, and only after
' that reads Filter Defaults.xml, whose entries need those units. The setters of
' DefaultProjectPath, LocationUnit and UseMetric record their option in a private change list,
' which LoadOptions clears at its end. Save writes both files, raises OptionChanged once per
' recorded change, and then clears the list again.
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports LORDATIX.Utility
Imports GalaSoft.MvvmLight.Messaging
Imports Norrilia.Readers
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Globalization
Imports System.Collections.ObjectModel

Public NotInheritable Class Options
  ''' <summary>
  ''' Save copies this into Version just before serializing, so every Options.xml it writes carries
  ''' this value.
  ''' </summary>
  Private Const CurrentVersion As Int32 = 2

#Region " Events "
  ''' <summary>
  ''' Raised by Save, once for each entry recorded in the change list since the last load or save.
  ''' </summary>
  Friend Event OptionChanged(ByVal sender As Object, ByVal Value As eOption)
#End Region

#Region " Properties "
  Public Property LogoTargetPath As String = String.Empty
  Public Property LogoSourcePath As String = String.Empty
  Public Property UserName As String = String.Empty
  Public Property SelectedFilterGeneratorID As String = "1"
  Public Property ExternalMap As String = "GoogleMaps"
  Public Property WindowBounds As System.Drawing.Rectangle
  Public Property MainWindowMaximized As Boolean
  Public Property FirstStart As Boolean = True
  Public ReadOnly Property ProjectList As New RecentProjectCollection
  Public ReadOnly Property RecentProjects As New Collection(Of String)
  ''' <summary>
  ''' LoadOptions seeds this with one built-in list when the loaded file had none.
  ''' </summary>
  Public ReadOnly Property DefinitionsModel As New ObservableKeyedCollection(Of String, FilterNameList)
  Public Property SelectedFilterDefaultsKey As String = ""
  Public Property CultureName As String = CultureInfo.CurrentUICulture.Name
  Public Property Sitelink2IsQa As Boolean
  Public Property PavelinkEnvironment As String = ""
  Public Property Version As Int32

  Private mLastReportSettings As New ReportSettings
  ''' <summary>
  ''' Marked XmlIgnore, so it is not written to Options.xml, and a deserialized instance starts with
  ''' a new ReportSettings from the field initializer.
  ''' </summary>
  <XmlIgnore> _
  Public Property LastReportSettings As ReportSettings
    Get
      Return mLastReportSettings
    End Get
    Private Set(ByVal value As ReportSettings)
      mLastReportSettings = value
    End Set
  End Property

  ''' <summary>
  ''' Off until the user turns analytics on (the welcome dialog offers it), as the start expects:
  ''' analytics stay off unless explicitly enabled.
  ''' </summary>
  Public Property AllowAnalytics As Boolean

  Private msDefaultProjectPath As String = String.Empty
  Public Property DefaultProjectPath As String
    Get
      Return msDefaultProjectPath
    End Get
    Set(ByVal value As String)
      ' Only a real change is recorded, so assigning the same path again raises nothing on the
      ' next Save; LocationUnit and UseMetric follow the same rule.
      If msDefaultProjectPath <> value Then
        ChangedOptions.Add(eOption.DefaultProjectPath)
        msDefaultProjectPath = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' The default unit of measure for locations in this project.
  ''' </summary>
  Private miLocationUnit As eUnit = eUnit.Feet
  Public Property LocationUnit As eUnit
    Get
      Return Me.miLocationUnit
    End Get
    Set(value As eUnit)
      If Me.miLocationUnit <> value Then
        ChangedOptions.Add(eOption.LocationUnit)
        Me.miLocationUnit = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' A property changed more than once, for example A to B and back to A, appears once per change,
  ''' and Save raises one event per entry.
  ''' </summary>
  Private ReadOnly Property ChangedOptions() As ICollection(Of eOption)
    Get
      Return moChangedOptions
    End Get
  End Property
  Private ReadOnly moChangedOptions As New Collection(Of eOption)

  ''' <summary>
  ''' Starts from whether the current region uses the metric system; a loaded file overrides it
  ''' through the tracked setter.
  ''' </summary>
  Private mbMetric As Boolean = RegionInfo.CurrentRegion.IsMetric
  Public Property UseMetric() As Boolean
    Get
      Return Me.mbMetric
    End Get
    Set(value As Boolean)
      If (Me.mbMetric <> value) Then
        ChangedOptions.Add(eOption.Metric)
        Me.mbMetric = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Kept out of Options.xml; Save writes these entries separately to Filter Defaults.xml, and
  ''' LoadFilterDefaults reads them back, keyed by each entry's Key.
  ''' </summary>
  <XmlIgnore> _
  Public ReadOnly Property FilterDefaults As New Dictionary(Of String, FilterDefaults)

  ''' <summary>
  ''' The dictionary lookup throws if SelectedFilterDefaultsKey is not a key. LoadOptions resets the
  ''' key to the first entry when it is missing, so this lookup is reliable only after LoadOptions
  ''' has run.
  ''' </summary>
  <XmlIgnore> _
  Public ReadOnly Property SelectedFilterDefaults As FilterDefaults
    Get
      Return Me.FilterDefaults.Item(SelectedFilterDefaultsKey)
    End Get
  End Property

  ''' <summary>
  ''' Not serialized; LoadOptions rebuilds it from UseMetric and LocationUnit on every load.
  ''' </summary>
  <XmlIgnore> _
  Public Property CurrentUnits As UnitManager

  Public Property SpotTestTypes As New SpotTestTypeManager
#End Region

  ''' <summary>
  ''' Replaces the caller's instance through ByRef: with the deserialized one when a file loads,
  ''' otherwise with a fresh Options.
  ''' </summary>
  Public Shared Sub LoadOptions(ByRef aoOptions As Options)

    Dim lbLoaded As Boolean
    Dim lsFile As String
    Dim lsAppData As Collection(Of String) = Utils.GetAppDataPaths()
    ' Paths are tried in the order GetAppDataPaths returns them. The first file that exists and
    ' deserializes wins; one that fails is logged and skipped.
    For Each lsPath In lsAppData
      lsFile = IO.Path.Combine(lsPath, "Options.xml")
      If LoadFromFile(aoOptions, lsFile) Then
        lbLoaded = True
        Exit For
      End If
    Next

    If Not lbLoaded Then
      aoOptions = New Options
    End If

    If aoOptions.DefinitionsModel.Count = 0 Then
      Dim loList As FilterNameList = New FilterNameList
      loList.Name.SetValue("Minnesota")
      loList.Routes.SetValues(DefaultRoutes)
      loList.Materials.SetValues(DefaultMaterials)
      loList.CenterlineOffsets.SetValues(DefaultCenterlineOffsets)
      aoOptions.DefinitionsModel.Add(loList)
    End If

    ' A folder that no longer exists falls back to Documents. That assignment goes through the
    ' tracked setter, but the change list is cleared at the end of this method, so it raises no
    ' event.
    If Not Directory.Exists(aoOptions.DefaultProjectPath) Then
      aoOptions.DefaultProjectPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    End If

    ' Turns the plain path list into ProjectList entries and then empties it, so the same paths
    ' are not converted again on the next load.
    If Not aoOptions.RecentProjects Is Nothing AndAlso
        aoOptions.RecentProjects.Count > 0 Then
      For Each lsProject In aoOptions.RecentProjects
        aoOptions.ProjectList.Add(New RecentProject With {.OriginalPath = lsProject})
      Next
      aoOptions.RecentProjects.Clear()
    End If

    ' Example: UseMetric True with LocationUnit None gives UnitManager(True, Meter), and UseMetric
    ' False gives Feet; any stored unit other than None is used as is.
    If aoOptions.LocationUnit = eUnit.None Then
      aoOptions.CurrentUnits = New UnitManager(aoOptions.UseMetric, If(aoOptions.UseMetric, eUnit.Meter, eUnit.Feet))
    Else
      aoOptions.CurrentUnits = New UnitManager(aoOptions.UseMetric, aoOptions.LocationUnit)
    End If

    'Hook into the new collection
    For Each lsPath In lsAppData
      ' Must run after CurrentUnits is set, because LoadFilterDefaults completes each entry with
      ' those units; the first file read without error stops the search.
      lsFile = System.IO.Path.Combine(lsPath, "Filter Defaults.xml")
      If LoadFilterDefaults(aoOptions, lsFile) Then
        Exit For
      End If
    Next

    'Make sure we have defaults
    If aoOptions.FilterDefaults.Count = 0 Then
      ' Built only when no file supplied an entry, so the dictionary always has at least one entry
      ' before the selected key is checked.
      Dim loDefaults As FilterDefaults = ProjectFactory.CreateFilterDefaults(aoOptions.CurrentUnits)
      loDefaults.Name.SetValue("Norrilia Defaults")
      aoOptions.FilterDefaults.Add(loDefaults.Key, loDefaults)
    End If

    ' Keys.First cannot fail here, because the block above guarantees at least one entry.
    If Not aoOptions.FilterDefaults.ContainsKey(aoOptions.SelectedFilterDefaultsKey) Then
      aoOptions.SelectedFilterDefaultsKey = aoOptions.FilterDefaults.Keys.First
    End If

    If aoOptions.SpotTestTypes.Count = 0 Then
      aoOptions.SpotTestTypes.CreateDefaults()
    End If

    ' Deserialization and the fixes above all pass through tracked setters; clearing the list
    ' means a fresh load reports no changes.
    aoOptions.ChangedOptions.Clear()

  End Sub

  ''' <summary>
  ''' Returns True only when the file exists and deserializes. A missing file returns False without
  ''' logging; any exception is logged and also returns False, and aoOptions is then left as it was,
  ''' because the assignment happens only after Deserialize returns.
  ''' </summary>
  Private Shared Function LoadFromFile(ByRef aoOptions As Options, ByVal asFile As String) As Boolean
    Try
      If IO.File.Exists(asFile) Then
        Dim loSerializer As New XmlSerializer(GetType(Options))
        Using loStream As New FileStream(asFile, FileMode.Open, FileAccess.Read)
          Using loReader As XmlReader = XmlReader.Create(loStream)
            aoOptions = CType(loSerializer.Deserialize(loReader), Options)
          End Using
        End Using
        Return True
      End If
    Catch ex As Exception
      Instrumentation.AddException(Of Options)(ex)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Reads each child of the root element as one FilterDefaults and skips entries whose Read
  ''' returns False. Kept entries are completed by CreateFilterDefaults, which adds missing
  ''' categories and parameters and applies CurrentUnits. A repeated key makes Add throw, which is
  ''' logged and returns False, so the caller tries the next path while entries already added
  ''' remain.
  ''' </summary>
  Private Shared Function LoadFilterDefaults(ByVal aoOptions As Options, ByVal asFile As String) As Boolean
    Try

      If IO.File.Exists(asFile) Then
        Dim loNavigator As XPathNavigator
        Dim loDoc As XPathDocument
        Using loReader As XmlReader = System.Xml.XmlReader.Create(asFile)
          loDoc = New XPath.XPathDocument(loReader)
        End Using
        loNavigator = loDoc.CreateNavigator
        ' The first move reaches the root element and the second reaches its first child entry.
        loNavigator.MoveToFirstChild()
        loNavigator.MoveToFirstChild()
        Do
          Dim loDefaults As New FilterDefaults
          If loDefaults.Read(loNavigator) Then
            ProjectFactory.CreateFilterDefaults(loDefaults, aoOptions.CurrentUnits)
            aoOptions.FilterDefaults.Add(loDefaults.Key, loDefaults)
          End If
        Loop While loNavigator.MoveToNext()
        Return True
      End If
    Catch ex As Exception
      Instrumentation.AddException(Of Options)(ex)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Always writes to LocalAppDataPath, whichever folder the options were loaded from.
  ''' </summary>
  Public Sub Save()
    Me.Version = CurrentVersion

    Dim lsFile As String
    Dim loSettings As New XmlWriterSettings
    loSettings.Encoding = Encoding.Unicode
    loSettings.Indent = True

    ' Both files share one Try, so a failure writing Options.xml also skips Filter Defaults.xml;
    ' the events below are raised either way.
    Try
      lsFile = Path.Combine(Workspace.LocalAppDataPath, "Options.xml")
      Using loWriter As New IO.StreamWriter(lsFile, False, Encoding.Unicode)
        Dim loSerializer As New XmlSerializer(GetType(Options))
        loSerializer.Serialize(loWriter, Me)
      End Using

      lsFile = System.IO.Path.Combine(Workspace.LocalAppDataPath, "Filter Defaults.xml")
      Using loWriter = System.Xml.XmlWriter.Create(lsFile, loSettings)
        loWriter.WriteStartElement("FilterDefaultsCollection")
        For Each loDefaults In Me.FilterDefaults
          loDefaults.Value.Write(loWriter)
        Next
        loWriter.WriteEndElement()
      End Using

    Catch ex As Exception
      'Ignore, existance of this file is not mandatory
      Instrumentation.AddException(Of Options)(ex)
    End Try

    ' Iterates over a copy, so a handler that sets a tracked property does not change the
    ' collection being enumerated.
    For Each lbOption In ChangedOptions.ToArray
      RaiseEvent OptionChanged(Me, lbOption)
    Next
    ChangedOptions.Clear()
  End Sub


  ''' <summary>
  ''' Keeps a private copy of the logo under LocalAppDataPath, named after the source file: a source
  ''' ending in logo.png becomes LocalAppDataPath\logo.png. Passing Nothing or an empty string
  ''' deletes the copy and clears both paths.
  ''' </summary>
  Public Sub UpdateLogo(ByVal asNewFile As String)
    LogoSourcePath = asNewFile
    If String.IsNullOrEmpty(LogoSourcePath) Then
      LORDATIX.Utility.DeleteFile(LogoTargetPath)
      LogoTargetPath = String.Empty
      Return
    End If
    ' The old copy is deleted before the new target is computed, even when the new file has the
    ' same name.
    If File.Exists(LogoTargetPath) Then
      LORDATIX.Utility.DeleteFile(LogoTargetPath)
    End If
    LogoTargetPath = IO.Path.Combine(Workspace.LocalAppDataPath, IO.Path.GetFileName(LogoSourcePath))

    'TFS #5998
    Try
      ' Overwriting is allowed; a failed copy is logged, and LogoTargetPath still holds the target
      ' path.
      IO.File.Copy(LogoSourcePath, LogoTargetPath, True)
    Catch ex As Exception
      'Ignore
      Instrumentation.AddException(Of Options)(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Used only to seed DefinitionsModel when a loaded file has no lists.
  ''' </summary>
  Private Shared ReadOnly DefaultRoutes() As String = {"TH", "CSAH", "CR", "MSAH", "MS"}
  Private Shared ReadOnly DefaultMaterials() As String = {"HMA", "WMA", "UTBWC", "CIR", "SFDR-I", "SFDR-P", "CCPR", "SMA", "LVL"}
  Private Shared ReadOnly DefaultCenterlineOffsets() As String = {"12L-CL", "CL-12R", "24L-12L", "12R-24R", "48L-36L", "36L-24L", "18L-CL", "CL-18R", "24R-36R", "36R-48R", "12L-12R", "24L-24R"}

End Class
