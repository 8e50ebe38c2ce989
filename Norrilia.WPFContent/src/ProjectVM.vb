' Project-level view model that builds one child view model per workspace area around a
' Common.Project. It restores the children's saved state from a WindowsVM.xml document inside the
' project's WindowsVM.zip entry, handing the same zip and navigator to each child in turn. Saving
' writes every child, in the same order, into one ViewModel XML element and stores it before the
' project file itself is saved. It also keeps an override filter list, headed by a None entry, in
' step with the project's filter library, and records the selected filter key in the project.
Imports System.Collections.ObjectModel
Imports LORDATIX.UI.Win

Public NotInheritable Class ProjectVM
    Implements IDisposable

    Dim disposedValue As Boolean

    Private ReadOnly _MapParentFactory As WPFContent.Map.MapParentViewModelFactory
    Public Property SelectedOverrideFilterVM As ListItem(Of String)
        Get
            Return mSelectedOverrideFilterVM
        End Get
        Set(value As ListItem(Of String))
            mSelectedOverrideFilterVM = value
            ' The selection is persisted as the item's key; the None entry stores an empty key.
            CurrentProject.SelectedOverrideFilterKey.SetValue(value.Value)
        End Set
    End Property
    Private mSelectedOverrideFilterVM As ListItem(Of String)

    Private ReadOnly Property InternalOverrideFilters As List(Of ListItem(Of String))
        Get
            Return _InternalOverrideFilters
        End Get
    End Property
    ''' <summary>
    ''' This list is shared with OverrideFiltersVM, which wraps it rather than copying it, so
    ''' changes made by LoadOverrideFilters show through the read-only collection.
    ''' </summary>
    Private ReadOnly _InternalOverrideFilters As List(Of ListItem(Of String))
    Public Property OverrideFiltersVM As ReadOnlyCollection(Of ListItem(Of String))
        Get
            Return mOverrideFiltersVM
        End Get
        Private Set(value As ReadOnlyCollection(Of ListItem(Of String)))
            mOverrideFiltersVM = value
        End Set
    End Property
    Private mOverrideFiltersVM As ReadOnlyCollection(Of ListItem(Of String))


    Public ReadOnly Property Viewer As ViewerVM
        Get
            Return _Viewer
        End Get
    End Property
    Private ReadOnly _Viewer As ViewerVM

    Public ReadOnly Property Alignments As AlignmentsVM
        Get
            Return _Alignments
        End Get
    End Property
    Private ReadOnly _Alignments As AlignmentsVM

    Public ReadOnly Property FileManager As FileManagerVM
        Get
            Return _FileManager
        End Get
    End Property
    Private ReadOnly _FileManager As FileManagerVM

    Public ReadOnly Property Filters As FiltersVM
        Get
            Return _Filters
        End Get
    End Property
    Private ReadOnly _Filters As FiltersVM

    Public ReadOnly Property Analysis As AnalysisVM
        Get
            Return _Analysis
        End Get
    End Property
    Private ReadOnly _Analysis As AnalysisVM
    Public ReadOnly Property SpotTests As SpotTestsVM
        Get
            Return _SpotTests
        End Get
    End Property
    Private ReadOnly _SpotTests As SpotTestsVM

    Public ReadOnly Property CurrentProject As Common.Project
        Get
            Return _CurrentProject
        End Get
    End Property
    Private ReadOnly _CurrentProject As Common.Project

    Public Sub New(ByVal aMapParentFactory As Map.MapParentViewModelFactory, aoProject As Common.Project)
        MyBase.New()
        _MapParentFactory = aMapParentFactory
        _CurrentProject = aoProject
        ' Each child except Analysis gets its own map parent from the factory; Analysis receives
        ' the factory itself.
        _Viewer = New ViewerVM(_MapParentFactory.Create(aoProject))
        _Alignments = New AlignmentsVM(_MapParentFactory.Create(aoProject))
        _FileManager = New FileManagerVM(_MapParentFactory.Create(aoProject), aoProject)
        _Filters = New FiltersVM(_MapParentFactory.Create(aoProject), aoProject)
        _SpotTests = New SpotTestsVM(_MapParentFactory.Create(aoProject), aoProject)
        _Analysis = New AnalysisVM(_MapParentFactory, aoProject)

        Using loReader As Common.IProjectReader2 = aoProject.CreateReader()
            Using loMS As IO.MemoryStream = New IO.MemoryStream()
                Using stream = loReader.OpenStream("WindowsVM.zip")
                    ' A project without this entry leaves every child view model in its default
                    ' state.
                    If stream IsNot Nothing Then
                        stream.CopyTo(loMS)
                        ' The copied stream is rewound so the zip is read from its start rather
                        ' than from the end where CopyTo left it.
                        loMS.Position = 0
                        Using loZip As Common.ZipProjectFile = New Common.ZipProjectFile(loMS, "ZIP_PASSWORD_PLACEHOLDER")
                            Dim loNav As Xml.XPath.XPathNavigator = loZip.OpenXPathNavigator("WindowsVM.xml")
                            Me.Viewer.Read(loZip, loNav)
                            Me.Alignments.Read(loZip, loNav)
                            Me.FileManager.Read(loZip, loNav)
                            Me.Filters.Read(loZip, loNav)
                            Me.SpotTests.Read(loZip, loNav)
                            Me.Analysis.Read(loZip, loNav)
                        End Using
                    End If
                End Using
            End Using
        End Using

        _InternalOverrideFilters = New List(Of ListItem(Of String))
        ' The None item has an empty key, which LoadOverrideFilters never removes and which
        ' matches a reset selection.
        InternalOverrideFilters.Add(New ListItem(Of String)(Languages.Strings.NoneItem, String.Empty))
        OverrideFiltersVM = New ReadOnlyCollection(Of ListItem(Of String))(InternalOverrideFilters)
        Call LoadOverrideFilters()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Call Dispose(True)
    End Sub

    Private Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                Viewer?.Dispose()
                Alignments?.Dispose()
                FileManager?.Dispose()
                Filters?.Dispose()
                SpotTests?.Dispose()
                Analysis?.Dispose()
            End If
        End If
        ' The flag makes any later Dispose call skip disposing the children again.
        disposedValue = True
    End Sub

    Public Function Save() As Common.SaveResult
        ' Saves over the project's current file name.
        Return Save(CurrentProject.Filename)
    End Function

    Public Function Save(ByVal asFile As String) As Common.SaveResult
        Dim lbOK As Boolean
        Dim loSettings As New Xml.XmlWriterSettings()
        ' The view model XML is written into memory as indented UTF-16 before being handed to the
        ' project.
        loSettings.Encoding = System.Text.Encoding.Unicode
        loSettings.Indent = True
        Using loMS As New IO.MemoryStream()
            Using loWriter As Xml.XmlWriter = Xml.XmlWriter.Create(loMS, loSettings)
                loWriter.WriteStartElement("ViewModel")
                Viewer.Write(loWriter)
                Alignments.Write(loWriter)
                FileManager.Write(loWriter)
                Filters.Write(loWriter)
                SpotTests.Write(loWriter)
                Analysis.Write(loWriter)
                loWriter.WriteEndElement()
            End Using
            ' This runs after the writer's Using block has ended, so the writer has flushed all of
            ' its XML into loMS.
            lbOK = CurrentProject.SaveViewModel(loMS, "WindowsVM.xml")
        End Using

        ' If the view model state could not be stored, the project file is not written and Fail is
        ' returned.
        If lbOK Then
            Return CurrentProject.Save(asFile)
        Else
            Return Common.SaveResult.Fail
        End If
    End Function

    Public Sub LoadOverrideFilters()
        Dim [of] As Common.OverrideFilter, fCurrKey As String
        fCurrKey = CurrentProject.SelectedOverrideFilterKey.GetValue()
        ' A stored key that is no longer in the library falls back to the empty key, which selects
        ' None.
        If Not CurrentProject.FilterLibrary.OverrideFilters.Contains(fCurrKey) Then
            fCurrKey = ""
        End If

        'UPDATE EXISTING ITEMS LIST
        Dim lvItem As ListItem(Of String)
        ' Existing items are updated in place, so their objects survive a reload: renamed filters
        ' only get new text, and items whose key has left the library are removed. Example: the
        ' list None, A, B with library B, C becomes None, B (text refreshed), and C is appended by
        ' the next loop.
        For Each lvItem In New LORDATIX.Collections.CollectionReverseEnumerator(Of ListItem(Of String))(InternalOverrideFilters)
            ' The None entry has an empty key and is skipped, so it is never removed.
            If lvItem.Value.Length > 0 Then
                If CurrentProject.FilterLibrary.OverrideFilters.TryGetValue(lvItem.Value, [of]) Then
                    lvItem.Text = [of].Name.GetValue()
                Else
                    InternalOverrideFilters.Remove(lvItem)
                End If
            End If
        Next

        For Each [of] In CurrentProject.FilterLibrary.OverrideFilters
            ' Only keys not already listed are appended, so each key appears once.
            If Not InternalOverrideFilters.Any(Function(item) item.Value = [of].Key) Then
                InternalOverrideFilters.Add(New ListItem(Of String)([of].Name.GetValue(), [of].Key))
            End If
        Next

        ' This matches the chosen key, or None's empty key after a reset. Assigning through the
        ' property also writes the key back to the project.
        SelectedOverrideFilterVM = InternalOverrideFilters.SingleOrDefault(Function(item) item.Value = fCurrKey)
    End Sub

End Class
