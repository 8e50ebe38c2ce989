' Holds one set of analysis selections (which machines, current or custom selection mode, filter
' groups and override filter) as typed entries in a PropertyCollection, and keeps a derived
' IsValid flag in step with them. Every change raised by the collection runs Validate and is then
' re-raised as this object's PropertyChanged with the same arguments. Read loads values from XML
' and recomputes IsValid. Write emits the values under an Analysis element. The owning object
' decides when to call either.
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX
Imports LORDATIX.Properties
Imports Norrilia.Languages

Public NotInheritable Class ProjectAnalysisSettings
  Implements ITypedNotifyPropertyChanged(Of ProjectAnalysisSettings)
  Implements IDisposable


  '************************************************
  '* This object serves as the container for the 
  '* user defined or system defined selections.
  '*
  '* It is not coupled to any other object.
  '*
  '* It is the responsibility of the containing or
  '* owning object to load, save, and manage this
  '* object.
  '*
  '************************************************


#Region " Definitions "

  ''' <summary>
  ''' Numeric keys for the collection entries. Each is registered with a matching name in the
  ''' constructor, and that name is what PropertyChanged reports.
  ''' </summary>
  Private Enum eProperty
    IsValid = 1
    UseCurrentSelections
    UseCustomSelections
    SelectedFilterGroups
    SelectedOverrideFilter
    SelectedMachines
  End Enum

#End Region
#Region " Public Events "

  Public Event PropertyChanged As GenericEventHandler(Of ProjectAnalysisSettings, System.ComponentModel.PropertyChangedEventArgs) Implements ITypedNotifyPropertyChanged(Of ProjectAnalysisSettings).PropertyChanged

#End Region
#Region " Public Interface "

  Public ReadOnly Property IsValid() As TGBoolean
    Get
      Return Me.Properties.ItemAsBoolean(eProperty.IsValid)
    End Get
  End Property

  Public ReadOnly Property UseCurrentSelections() As TGBoolean
    Get
      Return Me.Properties.ItemAsBoolean(eProperty.UseCurrentSelections)
    End Get
  End Property
  Public ReadOnly Property UseCustomSelections() As TGBoolean
    Get
      Return Me.Properties.ItemAsBoolean(eProperty.UseCustomSelections)
    End Get
  End Property

  Public ReadOnly Property SelectedFilterGroups() As TGStringArray
    Get
      Return Me.Properties.ItemAsStringArray(eProperty.SelectedFilterGroups)
    End Get
  End Property

  Public ReadOnly Property SelectedOverrideFilter() As TGString
    Get
      Return Me.Properties.ItemAsString(eProperty.SelectedOverrideFilter)
    End Get
  End Property

  Public ReadOnly Property SelectedMachines() As TGInt32Array
    Get
      Return Me.Properties.ItemAsInt32Array(eProperty.SelectedMachines)
    End Get
  End Property

#End Region
#Region " Public Properties "

  Private msKey As String

  ''' <summary>
  ''' Assigned once from ReaderUtils.CreateKey in the constructor. The private setter keeps it fixed
  ''' for the object's life, and it is written out as the Key attribute.
  ''' </summary>
  Public Property Key() As String
    Get
      Return msKey
    End Get
    Private Set(ByVal value As String)
      msKey = value
    End Set
  End Property

#End Region
#Region " Private Properties "

  Private ReadOnly Property Properties() As PropertyCollection
  Private disposedValue As Boolean

#End Region
#Region " Constructor "

  Friend Sub New()
    Key = Norrilia.Readers.ReaderUtils.CreateKey()
    _Properties = New PropertyCollection()
    ' Notifications stay off while entries are registered and defaults are set, so setup raises no
    ' change events.
    Me.Properties.AllowNotifications = False

    Me.Properties.Add(eProperty.IsValid, "IsValid", eDataType.[Boolean])
    Me.Properties.Add(eProperty.UseCurrentSelections, "UseCurrentSelections", eDataType.[Boolean])
    Me.Properties.Add(eProperty.UseCustomSelections, "UseCustomSelections", eDataType.[Boolean])
    Me.Properties.Add(eProperty.SelectedFilterGroups, "SelectedFilterGroups", eDataType.StringArray)
    Me.Properties.Add(eProperty.SelectedOverrideFilter, "SelectedOverrideFilter", eDataType.[String])
    Me.Properties.Add(eProperty.SelectedMachines, "SelectedMachines", eDataType.Int32Array)

    ' New settings start in current-selections mode.
    Me.UseCurrentSelections.SetValue(True)

    Me.Properties.AllowNotifications = True
    ' Validate runs before the handler is attached below, so the initial IsValid value does not
    ' pass through PropertyChangedEventHandler.
    Me.Validate()

    AddHandler Me.Properties.PropertyChanged, AddressOf PropertyChangedEventHandler
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub

  Private Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' Only the first call clears the owned collection; later calls do nothing.
        Properties.Clear()
      End If
    End If
    Me.disposedValue = True
  End Sub

#End Region
#Region " Private Methods "

  Private Sub PropertyChangedEventHandler(ByVal sender As PropertyBase, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    ' Validate itself sets IsValid, so revalidating on that change would re-enter Validate. Any
    ' other change recomputes IsValid before the original event is re-raised, so listeners see an
    ' up-to-date flag.
    If (e.PropertyName <> "IsValid") Then
      Me.Validate()
    End If
    RaiseEvent PropertyChanged(Me, e)
  End Sub

#End Region
#Region " Friend Methods "

  Friend Sub Read(ByVal aoNavigator As XPathNavigator)
    ' A missing navigator leaves the current values untouched.
    If (aoNavigator Is Nothing) Then Return

    LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.Properties, aoNavigator)
    ' IsValid is recomputed from the loaded values rather than taken from whatever value was
    ' stored.
    Me.Validate()
  End Sub

  Friend Sub Write(ByVal aoWriter As XmlWriter)
    aoWriter.WriteStartElement("Analysis")
    aoWriter.WriteAttributeString("Version", "2")
    aoWriter.WriteAttributeString("Key", Me.Key)
    LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)

  End Sub

#End Region


  ''' <summary>
  ''' For example, UseCurrentSelections True, UseCustomSelections False and three machines gives
  ''' valid. Both flags True fails the Xor test, so exactly one flag must be set. Custom mode with
  ''' machines but no filter groups is invalid. SelectedOverrideFilter is never checked.
  ''' </summary>
  Private Sub Validate()
    '********************************************
    '* The settings are valid IF:
    '*    [1] Either UseCurrentSelections or UseCustomSelections must be TRUE
    '*    [2] SelectedMachines must contain items
    '*    [3] IF UseCustomSelections is True 
    '*              THEN 
    '*              SelectedFilterGroups must contain items
    '*                  AND
    '*                    SelectedOverrideFilter may but do not have to contain filters
    '********************************************
    Dim lValid As Boolean = True
    If lValid Then lValid = (UseCurrentSelections.GetValue() Xor UseCustomSelections.GetValue())
    If lValid Then lValid = (SelectedMachines.Length > 0)
    If lValid AndAlso UseCustomSelections.GetValue Then lValid = (SelectedFilterGroups.Length > 0)

    Me.IsValid.SetValue(lValid)

  End Sub

End Class
