' Two view models for an options screen. TemplateVM holds one editable naming template as a name
' plus three text fields, each one entry per line, and recomputes IsValid whenever one of those
' three fields really changes. OptionsVM copies settings from an Options model into bindable
' properties and builds three child view models. It listens to their change events so that every
' edit runs CheckForChanges, which sets Changed by comparing the edited state with the model.
' UpdateModel writes everything back and saves; the Ready flag must stay False until the children
' exist.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Media
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports LORDATIX.Properties
Imports LORDATIX.UI.Win
Imports Norrilia.Common

Public NotInheritable Class TemplateVM
    Inherits ObservableObject
    
    ''' <summary>
    ''' Either a fresh GUID or the model's key, fixed at construction; Copy relies on the
    ''' parameterless constructor to give the duplicate its own identity.
    ''' </summary>
    Friend ReadOnly Property ID As String = String.Empty
    
    Private mIsInEditMode As Boolean
    Public Property IsInEditMode As Boolean
        Get
            Return mIsInEditMode
        End Get
        Set (ByVal value As Boolean)
            [Set](Of Boolean)(mIsInEditMode, value, "IsInEditMode")
        End Set
    End Property
    
    Private mIsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return mIsSelected
        End Get
        Set (ByVal value As Boolean)
            [Set](Of Boolean)(mIsSelected, value, "IsSelected")
        End Set
    End Property
    
    Private mIsValid As Boolean
    Public Property IsValid As Boolean
        Get
            Return mIsValid
        End Get
        Set (ByVal value As Boolean)
            SetProperty(Of Boolean)(mIsValid, value, "IsValid")
        End Set
    End Property
    
    Private msName As String = String.Empty
    Public Property Name As String
        Get
            Return msName
        End Get
        Set (ByVal value As String)
            [Set](Of String)(msName, value, "Name")
        End Set
    End Property
    
    Private mRoutes As String = String.Empty
    Public Property Routes As String
        Get
            Return mRoutes
        End Get
        Set (ByVal value As String)
            ' SetProperty returns True only when the stored value actually changed, so Verify runs
            ' once per real edit and not on a repeated assignment.
            If SetProperty(Of String)(mRoutes, value, "Routes") Then
                Verify()
            End If
        End Set
    End Property
    
    Private mMaterials As String = String.Empty
    Public Property Materials As String
        Get
            Return mMaterials
        End Get
        Set (ByVal value As String)
            If SetProperty(Of String)(mMaterials, value, "Materials") Then
                Verify()
            End If
        End Set
    End Property
    
    Private mOffsets As String = String.Empty
    Public Property Offsets As String
        Get
            Return mOffsets
        End Get
        Set (ByVal value As String)
            If SetProperty(Of String)(mOffsets, value, "Offsets") Then
                Verify()
            End If
        End Set
    End Property
    
        
    Public Sub New()
        MyBase.New
        
        ' Format "D" gives the 36-character hyphenated form, and the invariant culture keeps the
        ' key independent of the user's locale.
        _ID = Guid.NewGuid.ToString("D", Globalization.CultureInfo.InvariantCulture)
        
    End Sub
    
    Public Sub New(ByVal aoModel As FilterNameList)
        MyBase.New
        
        _ID = aoModel.Key
        
        Name = aoModel.Name.GetValue()
        
        ' Each list is joined with CRLF so the text box shows one value per line. These
        ' assignments go through the property setters, so after the three fields are set IsValid
        ' matches the loaded model. An empty list joins to an empty string, which leaves IsValid
        ' False.
        Routes = String.Join(vbCrLf, aoModel.Routes.GetValues())
        
        Materials = String.Join(vbCrLf, aoModel.Materials.GetValues())
        
        Offsets = String.Join(vbCrLf, aoModel.CenterlineOffsets.GetValues())
        
    End Sub
    
    
    ''' <summary>
    ''' The duplicate gets a new ID and the localized copy suffix on its name. IsInEditMode and
    ''' IsSelected are not carried over and start False. IsValid is recomputed by the setters while
    ''' the initializer runs.
    ''' </summary>
    Friend Function Copy() As TemplateVM
        
        Dim loVM As New TemplateVM() With
        {
            .Name = Name & Languages.Strings.CopySuffix,
            .Materials = Materials,
            .Routes = Routes,
            .Offsets = Offsets
        }
        
        Return loVM
        
    End Function
    
    
    ''' <summary>
    ''' A template is valid only when Routes, Materials and Offsets each contain a non-whitespace
    ''' character; Name is not checked. For example, Routes "A", Materials "B" and Offsets "  " give
    ''' IsValid False.
    ''' </summary>
    Private Sub Verify()
        
        Dim lbValid As Boolean = True
        
        If String.IsNullOrWhiteSpace(Routes) Then
            lbValid = False
        End If
        
        If lbValid AndAlso String.IsNullOrWhiteSpace(Materials) Then
            lbValid = False
        End If
        
        If lbValid AndAlso String.IsNullOrWhiteSpace(Offsets) Then
            lbValid = False
        End If
        
        IsValid = lbValid
        
    End Sub
    
End Class
'TemplateVM
'============================================================================

Public NotInheritable Class OptionsVM
    Inherits ViewModelBase2
    
    Private Const csName As String = "OptionsVM"
    
    ''' <summary>
    ''' The Options instance passed to the constructor, read as the baseline for change detection
    ''' and written by UpdateModel.
    ''' </summary>
    Private ReadOnly Property Model As Options
    
    ''' <summary>
    ''' Set by any assignment to NewLogoPath, even one that fails to load; nothing in this class
    ''' sets it back.
    ''' </summary>
    Private Property LogoChanged As Boolean
    
    Private Property CacheCleared As Boolean
    
    Private mNewLogoPath As String = String.Empty
    Friend Property NewLogoPath As String
        Get
            Return mNewLogoPath
        End Get
        Set (ByVal value As String)
            ' The flag is raised before loading, so a failed load still counts as a change. On
            ' failure the stored path becomes empty, while Logo keeps the image it showed before.
            LogoChanged = True
            If LoadLogo(value) Then
                mNewLogoPath = value
            Else
                mNewLogoPath = String.Empty
            End If
            CheckForChanges()
        End Set
    End Property
    
    Public ReadOnly Property SelectDefaultFolder As RelayCommand
    
    Private mChanged As Boolean
    Public Property Changed As Boolean
        Get
            Return mChanged
        End Get
        Set (ByVal value As Boolean)
            SetProperty(Of Boolean)(mChanged, value, "Changed")
        End Set
    End Property
    
    Private mHasLogo As Boolean
    Public Property HasLogo As Boolean
        Get
            Return mHasLogo
        End Get
        Set (ByVal value As Boolean)
            SetProperty(Of Boolean)(mHasLogo, value, "HasLogo")
        End Set
    End Property
    
    Private mAllowErrorReporting As Boolean
    Public Property AllowErrorReporting As Boolean
        Get
            Return mAllowErrorReporting
        End Get
        Set (ByVal value As Boolean)
            If SetProperty(Of Boolean)(mAllowErrorReporting, value, "AllowErrorReporting") Then
                CheckForChanges()
            End If
        End Set
    End Property
    
    Private mAllowAnalytics As Boolean
    Public Property AllowAnalytics As Boolean
        Get
            Return mAllowAnalytics
        End Get
        Set (ByVal value As Boolean)
            If SetProperty(Of Boolean)(mAllowAnalytics, value, "AllowAnalytics") Then
                CheckForChanges()
            End If
        End Set
    End Property
    
    Private mUserName As String
    Public Property UserName As String
        Get
            Return mUserName
        End Get
        Set (ByVal value As String)
            If SetProperty(Of String)(mUserName, value, "UserName") Then
                CheckForChanges()
            End If
        End Set
    End Property
    
    Private mDefaultProjectPath As String
    Public Property DefaultProjectPath As String
        Get
            Return mDefaultProjectPath
        End Get
        Set (ByVal value As String)
            If SetProperty(Of String)(mDefaultProjectPath, value, "DefaultProjectPath") Then
                CheckForChanges()
            End If
        End Set
    End Property
    
    Private mLogo As ImageSource
    Public Property Logo As ImageSource
        Get
            Return mLogo
        End Get
        Set (ByVal value As ImageSource)
            SetProperty(Of ImageSource)(mLogo, value, "Logo")
            ' HasLogo is recomputed on every assignment, including one where SetProperty saw no
            ' change.
            HasLogo = (Logo IsNot Nothing)
        End Set
    End Property
    
    Public ReadOnly Property FilterNamingVM As FilterNamingTemplatesVM
    
    Public ReadOnly Property FilterDefaultsVM As FilterDefaultsVM
    
    Public ReadOnly Property SpotTestTypesVM As SpotTestTypesVM
    
    ''' <summary>
    ''' The scalar settings are written first, the logo only if it was touched, then each child
    ''' pushes its own state. Model.Save runs once at the end, so a single save covers all edits.
    ''' </summary>
    Friend Sub UpdateModel()
        
        Model.AllowAnalytics = AllowAnalytics
        Model.DefaultProjectPath = DefaultProjectPath
        Model.UserName = UserName
        ' An empty NewLogoPath reaches UpdateLogo when the logo was cleared or the new file failed
        ' to load.
        If LogoChanged Then Model.UpdateLogo(NewLogoPath)
        
        FilterNamingVM.UpdateModel()
        
        FilterDefaultsVM.UpdateModel()
        
        SpotTestTypesVM.UpdateModel()
        
        Model.Save()
        
    End Sub
    
    
    ''' <summary>
    ''' The folder browser opens at the current default path. Only a confirmed choice updates
    ''' DefaultProjectPath, whose setter then runs CheckForChanges.
    ''' </summary>
    Private Sub SelectDefaultFolder_Execute()
            
        Dim loDialog As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog()
        
        If Workspace.DialogPath.EndsWith(Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
            loDialog.SelectedPath = DefaultProjectPath
        Else
            loDialog.SelectedPath = DefaultProjectPath
        End If
        
        If loDialog.ShowDialog() Then
            DefaultProjectPath = loDialog.SelectedPath
        End If
        
    End Sub
    
    Public Sub ClearCache()
            
        Workspace.ClearCache(0)
        ' CacheCleared stays True for the life of this view model, so Changed stays True after a
        ' clear as long as the validity checks pass.
        CacheCleared = True
        CheckForChanges()
        
    End Sub
    
    Public Sub New(ByVal aoOptions As Options)
        MyBase.New
        
        ' While Ready is False, the setters' calls to CheckForChanges return at once. This matters
        ' because FilterNamingVM and the other children are still Nothing at this point.
        Ready = False
        _SelectDefaultFolder = New RelayCommand(New Action(AddressOf SelectDefaultFolder_Execute), False)
        _Model = aoOptions
        AllowAnalytics = Model.AllowAnalytics
        UserName = Model.UserName
        DefaultProjectPath = Model.DefaultProjectPath
        ' Loading the logo directly, rather than through NewLogoPath, keeps LogoChanged False, so
        ' the initial logo does not count as an edit.
        LoadLogo(Model.LogoTargetPath)
        
        _FilterNamingVM = New FilterNamingTemplatesVM()
        ' Both events are needed: CollectionChanged covers templates added or removed, and
        ' ItemPropertyChanged covers edits inside an existing template.
        AddHandler _FilterNamingVM.TemplateList.CollectionChanged, AddressOf FilterNamingTemplates_CollectionChanged
        AddHandler _FilterNamingVM.TemplateList.ItemPropertyChanged, AddressOf FilterNamingTemplates_ItemPropertyChanged
        
        _FilterDefaultsVM = New FilterDefaultsVM()
        AddHandler FilterDefaultsVM.PropertyChanged, AddressOf ChildPropertyChangedHandler
        
        _SpotTestTypesVM = New SpotTestTypesVM(Model.SpotTestTypes)
        AddHandler SpotTestTypesVM.PropertyChanged, AddressOf ChildPropertyChangedHandler
        
        ' Changed is not computed here, so it starts False until the first edit.
        Ready = True
        
    End Sub
    
    
    Private Sub ChildPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        
        CheckForChanges()
        
    End Sub
    
    Private Sub FilterNamingTemplates_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        
        CheckForChanges()
        
    End Sub
    
    Private Sub FilterNamingTemplates_ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        
        CheckForChanges()
        
    End Sub
    
    
    ''' <summary>
    ''' Validation comes first. Template validity is checked only when the naming templates report a
    ''' change. An invalid template, or FilterDefaultsVM.CanAccept being False, forces Changed to
    ''' False. Otherwise the checks run in order and stop at the first difference.
    ''' </summary>
    Private Sub CheckForChanges()
        
        If Ready Then
            
            Dim lbFormatsValid As Boolean
            
            If FilterNamingVM.IsChanged Then
                lbFormatsValid = FilterNamingVM.TemplateListRO.All(Function(ByVal item As TemplateVM) item.IsValid)
            Else
                lbFormatsValid = True
            End If
            
            If lbFormatsValid Then
                lbFormatsValid = FilterDefaultsVM.CanAccept
            End If
            
            If lbFormatsValid Then
                
                Changed = CacheCleared
                
                If Changed = False Then
                    Changed = (Model.AllowAnalytics <> AllowAnalytics)
                End If
                
                If Changed = False Then
                    ' Paths compare without regard to case, so "C:\Proj" against "c:\proj" is not
                    ' a change. User names compare ordinally, so "Ann" against "ann" is a change.
                    Changed = Not String.Equals(Model.DefaultProjectPath, DefaultProjectPath, StringComparison.OrdinalIgnoreCase)
                End If
                
                If Changed = False Then
                    Changed = Not String.Equals(Model.UserName, UserName, StringComparison.Ordinal)
                End If
                
                If Changed = False Then
                    Changed = Model.UserName <> UserName
                End If
                
                If Changed = False Then
                    Changed = LogoChanged
                End If
                
                If Changed = False Then
                    ' A different number of templates than the model holds counts as a change by
                    ' itself.
                    Changed = (FilterNamingVM.TemplateListRO.Count <> Model.DefinitionsModel.Count)
                End If
                
                If Changed = False Then
                    Changed = FilterNamingVM.IsChanged
                End If
                
                If Changed = False Then
                    ' The defaults count as changed if the child reports a change or if its model
                    ' list differs in length from the stored defaults.
                    Changed = FilterDefaultsVM.IsChanged OrElse FilterDefaultsVM.Models.Count <> Model.FilterDefaults.Count
                End If
                
                If Changed = False Then
                    Changed = SpotTestTypesVM.Changed
                End If
                
                Changed = Changed AndAlso lbFormatsValid
                
            Else
                Changed = False
            End If
            
        End If
        
    End Sub
    
    
    ''' <summary>
    ''' Returns True when the image loads, or when the path is empty; in that case Logo is cleared.
    ''' Returns False when building the Uri or decoding the image throws. The exception is recorded,
    ''' and Logo is left as it was.
    ''' </summary>
    Private Function LoadLogo(ByVal asPath As String) As Boolean
        
        Dim lbRetVal As Boolean
        
        If asPath.IsNotEmpty() Then
            Try
                Dim loLogo As New Windows.Media.Imaging.BitmapImage()
                loLogo.BeginInit()
                ' With OnLoad, the whole image is read into memory during EndInit, so the file is
                ' not held open afterwards.
                loLogo.CacheOption = Windows.Media.Imaging.BitmapCacheOption.OnLoad
                ' The Uri constructor needs an absolute path or URI; a relative path throws and
                ' takes the catch branch.
                loLogo.UriSource = New Uri(asPath)
                loLogo.EndInit()
                Logo = loLogo
                lbRetVal = True
            Catch ex As Exception
                Instrumentation.AddException(Of OptionsVM)(ex)
            End Try
        Else
            Logo = Nothing
            lbRetVal = True
        End If
        
        Return lbRetVal
        
    End Function
    
End Class
'OptionsVM
'============================================================================
