' View models for editing a legend. CustomizeLegendVM copies a LegendVM's entries into editable
' CustomizeLegendItemVM rows, shows them sorted by Level, and offers commands to add or remove
' rows or to reload the system or Norrilia defaults. Every edit, whether to a row, the background
' or the list, sets IsChanged and reruns Validate, which recomputes CanAccept. Each row parses its
' Text into Level and keeps an IsValid flag, which LegendItemValidationRule reports to a WPF
' binding group. Accepted is set only when the dialog's OK handler calls Accept_Execute.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Extensions
Imports LORDATIX.UI.Win
Imports GalaSoft.MvvmLight.CommandWpf

Public NotInheritable Class CustomizeLegendVM : Inherits ObservableObject

#Region "Attributes"
    Private mIsChanged As Boolean
    Private mAccepted As Boolean
#End Region

#Region "Public properties"
    Public Property IsChanged As Boolean
        Get
            Return Me.mIsChanged
        End Get
        Private Set(value As Boolean)
            ' Set raises PropertyChanged only when the value actually differs.
            Me.Set(Of Boolean)(Me.mIsChanged, value, NameOf(Me.IsChanged))
        End Set
    End Property

    Public Property Accepted As Boolean
        Get
            Return Me.mAccepted
        End Get
        Private Set(value As Boolean)
            ' Unlike the other properties, this one changes silently and raises no notification.
            Me.mAccepted = value
        End Set
    End Property

    Public ReadOnly Property ValueCaption As String = String.Empty
    ''' <summary>
    ''' Palette that background and row colours are matched against; a colour not in it resolves to
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property AllColors As IReadOnlyCollection(Of ColorVM)

#End Region

#Region "Private properties"
    ''' <summary>
    ''' Underlying unsorted rows; commands and Validate work on this list, while the view binds to
    ''' SortedLegendItems.
    ''' </summary>
    Private ReadOnly Property LegendItems As ObservableItemCollection(Of CustomizeLegendItemVM)
    Private ReadOnly Property LegendViewModel As LegendVM
    Private ReadOnly Property SystemDefaultLegend As LegendVM
    Private ReadOnly Property NorriliaDefaultLegend As LegendVM
#End Region

#Region "Presentation"
    Public ReadOnly Property SortedLegendItems As CollectionViewSource

    Public Property CanAccept As Boolean
        Get
            Return Me.mCanAccept
        End Get
        Set(Value As Boolean)
            Me.Set(Me.mCanAccept, Value, NameOf(Me.CanAccept))
        End Set
    End Property

    Private mCanAccept As Boolean

    Public Property SelectedBackground As ColorVM
        Get
            Return Me.mSelectedBackground
        End Get
        Set(value As ColorVM)
            ' Set returns True only on a real change, so reselecting the same colour neither
            ' validates nor marks the dialog changed.
            If Me.Set(Me.mSelectedBackground, value, NameOf(Me.SelectedBackground)) Then
                Me.Validate()
                Me.IsChanged = True
            End If
        End Set
    End Property

    Private mSelectedBackground As ColorVM

    Public Property SelectedLegendItem As CustomizeLegendItemVM
        Get
            Return Me.mSelectedLegendItem
        End Get
        Set(value As CustomizeLegendItemVM)
            Me.Set(Me.mSelectedLegendItem, value, NameOf(Me.SelectedLegendItem))
        End Set
    End Property

    Private mSelectedLegendItem As CustomizeLegendItemVM

    Public Property FocusedLegendItem As CustomizeLegendItemVM
        Get
            Return Me.mFocusedLegendItem
        End Get
        Set(value As CustomizeLegendItemVM)
            ' Nothing is ignored unless the list is empty. This keeps the last focused row, which
            ' Remove_Execute falls back to when no row is selected.
            If value IsNot Nothing OrElse (value Is Nothing AndAlso LegendItems.Count = 0) Then
                Me.Set(Me.mFocusedLegendItem, value, NameOf(Me.FocusedLegendItem))
            End If
        End Set
    End Property

    Private mFocusedLegendItem As CustomizeLegendItemVM
#End Region

#Region "Commands"
    Public ReadOnly Property Add As RelayCommand
    Public ReadOnly Property Remove As RelayCommand
    Public ReadOnly Property UseCustomDefaults As RelayCommand
    Public ReadOnly Property UseNorriliaDefaults As RelayCommand
#End Region

#Region "Command implementations"
    Private Sub Add_Execute()
        Me.AddItem()
        Me.Validate()
        Me.IsChanged = True
    End Sub

    Private Sub Remove_Execute()
        ' The selected row takes precedence over the focused one; if neither is found, nothing
        ' happens.
        Dim liSelectedIndex As Integer = -1
        If Me.SelectedLegendItem IsNot Nothing Then
            liSelectedIndex = Me.LegendItems.IndexOf(Me.SelectedLegendItem)
        ElseIf Me.FocusedLegendItem IsNot Nothing Then
            liSelectedIndex = Me.LegendItems.IndexOf(Me.FocusedLegendItem)
        End If

        If liSelectedIndex <> -1 Then
            Me.LegendItems.RemoveAt(liSelectedIndex)
            If Me.LegendItems.Count = 0 Then
                Me.FocusedLegendItem = Nothing
            Else
                ' The same position is reselected, clamped to the end. For example, removing index
                ' 2 of 3 rows leaves 2 rows, so index 1 is selected.
                If liSelectedIndex >= Me.LegendItems.Count Then liSelectedIndex = Me.LegendItems.Count - 1
                Me.SelectedLegendItem = Me.LegendItems.Item(liSelectedIndex)
            End If
            Me.Validate()
            Me.IsChanged = True
        End If
    End Sub

    Private Function Remove_CanExecute() As Boolean
        ' This mirrors the Execute logic: there must be rows and some row to target.
        Return Me.LegendItems.Count > 0 AndAlso (Me.SelectedLegendItem IsNot Nothing OrElse Me.FocusedLegendItem IsNot Nothing)
    End Function

    Private Function UseCustomDefaults_CanExecute() As Boolean
        Return Me.SystemDefaultLegend IsNot Nothing
    End Function

    Private Sub UseCustomDefaults_Execute()
        ' Rows are replaced wholesale. Each colour is matched exactly against the palette, so an
        ' unmatched colour gives a row with no BrushInfo, which keeps CanAccept False.
        ' SingleOrDefault throws if the palette holds the same colour twice.
        Me.LegendItems.Clear()
        For Each loLegendItem In Me.SystemDefaultLegend.LegendItems
            Me.AddItem(loLegendItem.Text, Me.AllColors.SingleOrDefault(Function(item) item.Brush.Color = loLegendItem.Color.Color))
        Next
        Me.IsChanged = True
        Me.Validate()
    End Sub

    Private Function UseNorriliaDefaults_CanExecute() As Boolean
        Return Me.NorriliaDefaultLegend IsNot Nothing
    End Function

    Private Sub UseNorriliaDefaults_Execute()
        Me.LegendItems.Clear()
        For Each loLegendItem In Me.NorriliaDefaultLegend.LegendItems
            Me.AddItem(loLegendItem.Text, Me.AllColors.SingleOrDefault(Function(item) item.Brush.Color = loLegendItem.Color.Color))
        Next
        Me.IsChanged = True
        Me.Validate()
    End Sub

    ''' <summary>
    ''' Called by the dialog's OK handler; it only records acceptance.
    ''' </summary>
    Friend Sub Accept_Execute()
        Me.Accepted = True
    End Sub

#End Region

    Private Sub LegendItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Any edit of any item marks the dialog changed, then refreshes CanAccept.
        Me.IsChanged = True
        Me.Validate()
    End Sub

    ''' <summary>
    ''' Commands are created first; their CanExecute methods read the default legends built below.
    ''' </summary>
    Public Sub New(aoLegendVM As LegendVM)
        Me.Add = New RelayCommand(AddressOf Add_Execute)
        Me.Remove = New RelayCommand(AddressOf Remove_Execute, AddressOf Remove_CanExecute)
        Me.UseCustomDefaults = New RelayCommand(AddressOf UseCustomDefaults_Execute, AddressOf UseCustomDefaults_CanExecute)
        Me.UseNorriliaDefaults = New RelayCommand(AddressOf UseNorriliaDefaults_Execute, AddressOf UseNorriliaDefaults_CanExecute)

        Dim loDefaultSystemDataLegend As Common.DataLegend = Nothing

        _LegendViewModel = aoLegendVM

        ' The system default is looked up by this legend's Key within its machine category. If no
        ' collection loads, that default stays Nothing and UseCustomDefaults is disabled.
        Dim loLegendCollection = Common.DataLegendCollection.LoadSystemDefaults(LegendViewModel.MachineCategory)
        If loLegendCollection IsNot Nothing Then
            loDefaultSystemDataLegend = loLegendCollection.Items.Item(LegendViewModel.Key)
        End If

        If loDefaultSystemDataLegend IsNot Nothing Then
            ' The default takes the edited legend's unit system only when one is set.
            If aoLegendVM.MeasurementUnit <> Nothing Then loDefaultSystemDataLegend.SetUnitSystem(aoLegendVM.MeasurementUnit)
            Me._SystemDefaultLegend = New LegendVM(loDefaultSystemDataLegend, LegendViewModel.Name, LegendViewModel.MachineCategory, LegendViewModel.MachineCategoryName)
        End If

        ' If no Norrilia default exists for the Key, the UseNorriliaDefaults command stays
        ' disabled.
        Dim loNorriliaDefaultDataLegend As Common.DataLegend = Common.DataLegendCollection.CreateDefaultLegend(LegendViewModel.Key)

        If loNorriliaDefaultDataLegend IsNot Nothing Then
            If aoLegendVM.MeasurementUnit <> Nothing Then loNorriliaDefaultDataLegend.SetUnitSystem(aoLegendVM.MeasurementUnit)
            Me._NorriliaDefaultLegend = New LegendVM(loNorriliaDefaultDataLegend, LegendViewModel.Name, LegendViewModel.MachineCategory, LegendViewModel.MachineCategoryName)
        End If

        Me._AllColors = WpfUtils.AllColors

        Dim liArgb As Integer = LegendViewModel.LegendBackground.Color.ToARGB
        ' The colour is compared by ARGB value; a background outside the palette gives Nothing and
        ' blocks acceptance.
        Me.SelectedBackground = Me.AllColors.SingleOrDefault(Function(item) item.Brush.Color.ToARGB = liArgb)
        ' The list is created after SelectedBackground is assigned, so the Validate run by that
        ' setter sees LegendItems as Nothing, which is why Validate checks for it.
        Me._LegendItems = New ObservableItemCollection(Of CustomizeLegendItemVM)

        For Each loLegendItem In LegendViewModel.LegendItems
            Me.AddItem(loLegendItem.Text, Me.AllColors.SingleOrDefault(Function(item) item.Brush.Color = loLegendItem.Color.Color))
        Next

        Me._SortedLegendItems = New CollectionViewSource
        Me.SortedLegendItems.Source = Me.LegendItems
        ' The highest Level is shown first.
        Me.SortedLegendItems.SortDescriptions.Add(New SortDescription(NameOf(CustomizeLegendItemVM.Level), ListSortDirection.Descending))

        Me._ValueCaption = LegendViewModel.Description
        Me.Validate()
        ' The setters above have already set IsChanged, so it is reset to mark the freshly loaded
        ' state as unchanged.
        Me.IsChanged = False
    End Sub

#Region "The real worker methods"
    Private Function AddItem() As CustomizeLegendItemVM
        ' A new row gets text "0" and the palette entry whose Text is "White", or no colour if
        ' none matches.
        Return Me.AddItem("0", Me.AllColors.SingleOrDefault(Function(item) item.Text = "White"))
    End Function

    Private Function AddItem(asText As String, aoColor As ColorVM) As CustomizeLegendItemVM
        Dim loLegendItem As New CustomizeLegendItemVM
        loLegendItem.Text = asText
        loLegendItem.BrushInfo = aoColor
        Me.LegendItems.Add(loLegendItem)
        ' The handler is attached after Text and BrushInfo are set, so filling a row does not by
        ' itself mark the dialog changed.
        AddHandler loLegendItem.PropertyChanged, AddressOf Me.LegendItem_PropertyChanged

        Return loLegendItem
    End Function

    ''' <summary>
    ''' Acceptance needs a background, at least one row, and every row with parseable text and a
    ''' colour.
    ''' </summary>
    Private Sub Validate()
        Dim lbCanAccept As Boolean = Me.SelectedBackground IsNot Nothing
        If lbCanAccept Then
            lbCanAccept = Me.LegendItems IsNot Nothing AndAlso Me.LegendItems.Count > 0
        End If
        If lbCanAccept Then lbCanAccept = Me.LegendItems.All(
            Function(item) item.IsValid AndAlso item.BrushInfo IsNot Nothing)
        Me.CanAccept = lbCanAccept
    End Sub

#End Region
End Class

''' <summary>
''' One editable legend row: Text is what the user types, Level is the last value parsed from it,
''' and BrushInfo is the chosen colour.
''' </summary>
Public NotInheritable Class CustomizeLegendItemVM : Inherits ObservableObject

    Public Property IsValid As Boolean
        Get
            Return Me.mIsValid
        End Get
        Private Set(value As Boolean)
            Me.Set(Me.mIsValid, value, NameOf(Me.IsValid))
        End Set
    End Property

    ''' <summary>
    ''' Starts True to match the initial text "0".
    ''' </summary>
    Private mIsValid As Boolean = True

    Public Property Text As String
        Get
            Return Me.mText
        End Get
        Set(value As String)
            If Me.Set(Me.mText, value, NameOf(Me.Text)) Then
                Dim lfLevel As Single
                ' The current culture applies, so "1,5" parses as 1.5 under a German culture, and
                ' exponents such as "1.5e2" give 150 under English. Text that fails to parse
                ' leaves Level at its previous value.
                If Single.TryParse(value,
                                   NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingWhite Or
                                   NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                                   CultureInfo.CurrentCulture, lfLevel) Then
                    Me.Level = lfLevel
                End If
                Me.Validate()
            End If
        End Set
    End Property

    Private mText As String = "0"

    Public Property Level As Single
        Get
            Return Me.mLevel
        End Get
        Set(value As Single)
            Me.Set(Me.mLevel, value, NameOf(Me.Level))
        End Set
    End Property

    Private mLevel As Single

    Public Property BrushInfo As ColorVM
        Get
            Return Me.mColor
        End Get
        Set(value As ColorVM)
            If Me.Set(Me.mColor, value, NameOf(Me.BrushInfo)) Then
                Me.Validate()
            End If
        End Set
    End Property

    Private mColor As ColorVM

    ''' <summary>
    ''' Only Text is checked here; a missing BrushInfo is caught by the parent's Validate.
    ''' </summary>
    Private Sub Validate()
        Dim lbIsValid As Boolean = True
        ' A Nothing or non-numeric Text makes the row invalid; the parsed value is discarded.
        If lbIsValid Then lbIsValid = Single.TryParse(Me.Text,
                                                      NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingWhite Or
                                                      NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                                                      CultureInfo.CurrentCulture, 0!)
        Me.IsValid = lbIsValid
    End Sub
End Class

''' <summary>
''' Row-level rule for a BindingGroup. It does not parse anything itself and only reports the
''' IsValid flag the row view model already computed.
''' </summary>
Public Class LegendItemValidationRule : Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) _
        As ValidationResult

        ' The value is the BindingGroup, and its first item must be the row's
        ' CustomizeLegendItemVM.
        Dim loVM As CustomizeLegendItemVM = TryCast(CType(value, BindingGroup).Items(0), CustomizeLegendItemVM)

        If loVM.IsValid Then
            Return ValidationResult.ValidResult
        Else
            Return New ValidationResult(False, "Not a valid number.")
        End If
    End Function
End Class
