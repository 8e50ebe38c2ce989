Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports LORDATIX.UI.Win
Imports LORDATIX.Units
Imports Norrilia.Common

''' <summary>
''' View model of the welcome dialog
''' </summary>
Public NotInheritable Class WelcomeVM
    Inherits LORDATIX.ObservableObject

#Region "Constants"

#End Region

#Region "Fields"
    Private mAllowAnalytics As Boolean
    Private mUseSIUnits As Boolean
    Private mDefaultProjectPath As String
    Private mSelectedLocationUnit As ListItem(Of eUnit)
    Private mLocationUnitList As ObjectModel.ObservableCollection(Of ListItem(Of eUnit))

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets whether or not anonomized analytics data is collected.
    ''' </summary>
    Public Property AllowAnalytics As Boolean
        Get
            Return mAllowAnalytics
        End Get
        Set(value As Boolean)
            [Set](mAllowAnalytics, value, "AllowAnalytics")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether SI units are used for display (otherwise English units will be used)
    ''' </summary>
    Public Property UseSIUnits As Boolean
        Get
            Return mUseSIUnits
        End Get
        Set(value As Boolean)
            [Set](mUseSIUnits, value, "UseSIUnits")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the default project path
    ''' </summary>
    Public Property DefaultProjectPath As String
        Get
            Return mDefaultProjectPath
        End Get
        Set(value As String)
            [Set](mDefaultProjectPath, value, "DefaultProjectPath")
        End Set
    End Property

    ''' <summary>
    ''' gets or sets the selected LocationUnit
    ''' </summary>
    Public Property SelectedLocationUnit As ListItem(Of eUnit)
        Get
            Return mSelectedLocationUnit
        End Get
        Set(value As ListItem(Of eUnit))
            [Set](mSelectedLocationUnit, value, "SelectedLocationUnit")
        End Set
    End Property

    ''' <summary>
    ''' Gets the LocationUnitList
    ''' </summary>
    Public Property LocationUnitList As ObjectModel.ObservableCollection(Of ListItem(Of eUnit))
        Get
            Return mLocationUnitList
        End Get
        Private Set(value As ObjectModel.ObservableCollection(Of ListItem(Of eUnit)))
            [Set](mLocationUnitList, value, "LocationUnitList")
        End Set
    End Property

    ''' <summary>
    ''' Applies the selected options and saves them.
    ''' </summary>
    Public ReadOnly Property Accept As New RelayCommand(AddressOf Accept_Execute, False)

#End Region

#Region "Constructor"

    Public Sub New()
        ' Units and folder start from the stored options so the dialog shows the current
        ' settings.
        UseSIUnits = Workspace.Options.UseMetric
        ' Analytics starts enabled regardless of the stored option.
        AllowAnalytics = True
        DefaultProjectPath = Workspace.Options.DefaultProjectPath

        LocationUnitList = New ObjectModel.ObservableCollection(Of ListItem(Of eUnit))
        ' Only these three units are offered, in this order.
        LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.FeetInternational).LongName, UnitConversion.Units(eUnit.FeetInternational).ID))
        LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.Meters).LongName, UnitConversion.Units(eUnit.Meters).ID))
        LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.FeetAndInchesInternational).LongName, UnitConversion.Units(eUnit.FeetAndInchesInternational).ID))
        ' SingleOrDefault gives Nothing when the stored unit is none of the three; Accept
        ' keeps the stored unit when there is no selection.
        SelectedLocationUnit = LocationUnitList.SingleOrDefault(Function(item) item.Value = Workspace.Options.LocationUnit)

    End Sub

#End Region

#Region "Methods"

    Private Sub Accept_Execute()
        Workspace.Options.UseMetric = UseSIUnits
        Workspace.Options.AllowAnalytics = AllowAnalytics
        Workspace.Options.DefaultProjectPath = DefaultProjectPath
        If SelectedLocationUnit IsNot Nothing Then Workspace.Options.LocationUnit = SelectedLocationUnit.Value
        ' DialogPath is set to the chosen project folder as well.
        Workspace.DialogPath = DefaultProjectPath
        ' Cleared before Save so the flag is stored with the other options.
        Workspace.Options.FirstStart = False  'User has seen the welcome dialog
        ' Save comes last so every assignment above is written.
        Workspace.Options.Save()
    End Sub

#End Region

End Class
