' Keeps an editable list of filter naming templates for a WPF dialog, with commands to add, copy,
' delete, undelete and rename entries and methods to import, export and write them back to the
' workspace options. The constructor loads one TemplateVM per entry of
' Common.Workspace.Options.DefinitionsModel and then subscribes to the list's collection and
' item-property events. Those two handlers keep SelectedTemplate, IsSelectionValid, IsChanged and
' Export_CanExecute in step with the list. Deleted templates go onto a stack, so Undelete restores
' them newest first. The options model is only changed when UpdateModel runs, which drops entries
' with no matching template ID and copies every template's fields into the model.
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX.Collections
Imports System.Collections.ObjectModel

Public NotInheritable Class FilterNamingTemplatesVM
    Inherits LORDATIX.ObservableObject


    Private Const csName As String = "FilterNamingTemplatesVM"

    ''' <summary>
    ''' Holds removed templates in deletion order; Undelete pops the most recent one, and templates
    ''' leave the stack only that way.
    ''' </summary>
    Private ReadOnly Property DeletedTemplates As Stack(Of TemplateVM)

    Public ReadOnly Property TemplateList As ObservableItemCollection(Of TemplateVM)
    ''' <summary>
    ''' Read-only wrapper built over TemplateList in the constructor, so every add and remove on
    ''' TemplateList shows through it.
    ''' </summary>
    Public ReadOnly Property TemplateListRO As ReadOnlyObservableCollection(Of TemplateVM)

    Dim mSelectedTemplate As TemplateVM
    Public Property SelectedTemplate As TemplateVM
        Get
            Return mSelectedTemplate
        End Get
        Set(value As TemplateVM)
            [Set](mSelectedTemplate, value, "SelectedTemplate")
            ' IsSelectionValid follows SelectedTemplate, including when the selection is cleared
            ' after the list empties.
            IsSelectionValid = (SelectedTemplate IsNot Nothing)
        End Set
    End Property

    Private mIsChanged As Boolean
    ''' <summary>
    ''' Set to true by any collection change and by any item property change other than IsSelected;
    ''' no code in this class sets it back to false.
    ''' </summary>
    Public Property IsChanged As Boolean
        Get
            Return mIsChanged
        End Get
        Private Set(value As Boolean)
            [Set](Of Boolean)(mIsChanged, value, NameOf(IsChanged))
        End Set
    End Property

    Private mIsSelectionValid As Boolean
    Public Property IsSelectionValid As Boolean
        Get
            Return mIsSelectionValid
        End Get
        Private Set(value As Boolean)
            [Set](Of Boolean)(mIsSelectionValid, value, NameOf(IsSelectionValid))
        End Set
    End Property

    Private mExport_CanExecute As Boolean
    ''' <summary>
    ''' True while the list holds at least one template; set once in the constructor and recomputed
    ''' on every collection change.
    ''' </summary>
    Public Property Export_CanExecute As Boolean
        Get
            Return mExport_CanExecute
        End Get
        Private Set(value As Boolean)
            [Set](Of Boolean)(mExport_CanExecute, value, NameOf(Export_CanExecute))
        End Set
    End Property


    Private _NewTemplate As RelayCommand
    Public ReadOnly Property NewTemplate As RelayCommand
        Get
            Return _NewTemplate
        End Get
    End Property
    ''' <summary>
    ''' IsSelected is set once the template is already in the list; TemplateList_ItemPropertyChanged
    ''' turns that change into the new SelectedTemplate.
    ''' </summary>
    Private Sub NewTemplate_Execute()
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(NewTemplate_Execute)}")
            Dim loTemplate As New TemplateVM
            loTemplate.Name = "New item"
            TemplateList.Add(loTemplate)
            loTemplate.IsSelected = True
        End Using
    End Sub

    ''' <summary>
    ''' Scans the XML file node by node and wraps each FilterDefinitions element in a TemplateVM. A
    ''' template whose ID matches an existing one replaces it (the old one is removed and the new
    ''' one appended), otherwise it is simply appended. Any exception is passed to
    ''' Common.Instrumentation.AddException and ends the import, leaving templates already added in
    ''' place.
    ''' </summary>
    Friend Sub Import_Execute(ByVal asFile As String)
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(Import_Execute)}")
            Try
                Dim oDS As Common.FilterNameList
                Dim oSettings = New System.Xml.XmlReaderSettings
                oSettings = New Xml.XmlReaderSettings()
                ' With Ignore, a document type declaration is skipped instead of raising an
                ' exception.
                oSettings.DtdProcessing = Xml.DtdProcessing.Ignore
                Using oReader = System.Xml.XmlReader.Create(asFile, oSettings)
                    Do
                        oReader.MoveToContent()
                        ' MoveToContent skips whitespace and comments so the test sees the next
                        ' element; any other element, such as the roots Export_Execute writes, is
                        ' stepped past by Read.
                        If oReader.IsStartElement("FilterDefinitions") Then
                            oDS = New Common.FilterNameList
                            oDS.ReadXml(oReader)
                            Dim oNew = New TemplateVM(oDS)
                            ' SingleOrDefault throws if two existing templates share the ID, which
                            ' ends the import through the Catch.
                            Dim oExist = TemplateList.SingleOrDefault(
                                Function(item) item.ID = oNew.ID
                                )
                            If oExist IsNot Nothing Then
                                TemplateList.Remove(oExist)
                            End If
                            TemplateList.Add(oNew)
                        End If
                    Loop While oReader.Read
                End Using
            Catch ex As Exception
                Common.Instrumentation.AddException(Of FilterNamingTemplatesVM)(ex)
                Exit Sub
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Overwrites asFile with UTF-16 XML: a NorriliaSettings root with Version 1 holding a
    ''' FilterDefinitionsCollection with one FilterDefinitions element per template, the element
    ''' Import_Execute looks for. Exceptions are logged and swallowed the same way as in
    ''' Import_Execute.
    ''' </summary>
    Friend Sub Export_Execute(ByVal asFile As String)
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(Export_Execute)}")
            Try
                Dim oSet As System.Xml.XmlWriterSettings
                oSet = New Xml.XmlWriterSettings
                oSet.Encoding = System.Text.Encoding.Unicode
                oSet.Indent = True
                Using oSW As New IO.StreamWriter(asFile, False, System.Text.Encoding.Unicode)
                    Using w As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(oSW, oSet)
                        ' root level element
                        w.WriteStartElement("NorriliaSettings")
                        w.WriteAttributeString("Version", "1")

                        w.WriteStartElement("FilterDefinitionsCollection")
                        Dim oDS As Common.FilterNameList
                        For Each temp In TemplateListRO
                            oDS = New Common.FilterNameList
                            ' Offsets, Materials and Routes are multi-line text in the template
                            ' and are split into arrays with blank lines dropped, the same
                            ' conversion UpdateModel uses.
                            oDS.CenterlineOffsets.SetValues(FilterNamingTemplatesVM.LinesToArray(temp.Offsets))
                            oDS.Materials.SetValues(FilterNamingTemplatesVM.LinesToArray(temp.Materials))
                            oDS.Name.SetValue(temp.Name)
                            oDS.Routes.SetValues(FilterNamingTemplatesVM.LinesToArray(temp.Routes))
                            w.WriteStartElement("FilterDefinitions")
                            oDS.WriteXml(w)
                            w.WriteEndElement()
                        Next
                        w.WriteEndElement() ' ///FilterDefinitionsCollection

                        w.WriteEndElement() '</NorriliaSettings>
                    End Using ' System.Xml.XmlWriter
                End Using ' IO.StreamWriter
            Catch ex As Exception
                Common.Instrumentation.AddException(Of FilterNamingTemplatesVM)(ex)
                Exit Sub
            End Try
        End Using
    End Sub

    Private _Copy As RelayCommand
    Public ReadOnly Property Copy As RelayCommand
        Get
            Return _Copy
        End Get
    End Property
    Private Function Copy_CanExecute() As Boolean
        Return (SelectedTemplate IsNot Nothing)
    End Function
    ''' <summary>
    ''' The copy is appended at the end of the list; the Nothing check covers calls made without
    ''' consulting Copy_CanExecute.
    ''' </summary>
    Private Sub Copy_Execute()
        If SelectedTemplate Is Nothing Then
            Exit Sub
        Else
            Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(Copy_Execute)}")
                Dim oCopy = SelectedTemplate.Copy()
                TemplateList.Add(oCopy)
            End Using
        End If
    End Sub

    Private _Delete As RelayCommand
    Public ReadOnly Property Delete As RelayCommand
        Get
            Return _Delete
        End Get
    End Property
    Private Function Delete_CanExecute() As Boolean
        Return (SelectedTemplate IsNot Nothing)
    End Function
    ''' <summary>
    ''' The template is pushed before it is removed, so it is already on the undo stack when the
    ''' CollectionChanged handler moves the selection; a selection is required, as Delete_CanExecute
    ''' enforces.
    ''' </summary>
    Private Sub Delete_Execute()
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(Delete_Execute)}")
            DeletedTemplates.Push(SelectedTemplate)
            TemplateList.Remove(SelectedTemplate)
        End Using
    End Sub

    Private _Rename As RelayCommand
    Public ReadOnly Property Rename As RelayCommand
        Get
            Return _Rename
        End Get
    End Property
    Private Function Rename_CanExecute() As Boolean
        Return (SelectedTemplate IsNot Nothing)

    End Function
    ''' <summary>
    ''' Only puts the selected template into edit mode; it needs a selection, as Rename_CanExecute
    ''' requires.
    ''' </summary>
    Private Sub Rename_Execute()
        SelectedTemplate.IsInEditMode = True
    End Sub

    Private _Undelete As RelayCommand
    Public ReadOnly Property Undelete As RelayCommand
        Get
            Return _Undelete
        End Get
    End Property
    Private Function Undelete_CanExecute() As Boolean
        Return (DeletedTemplates.Count > 0)
    End Function
    Private Sub Undelete_Execute()
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(Undelete_Execute)}")
            ' The restored template is appended at the end, not put back at its old position.
            Dim oTemplate = DeletedTemplates.Pop
            TemplateList.Add(oTemplate)
        End Using
    End Sub


    ''' <summary>
    ''' Any IsSelected change makes the sender the SelectedTemplate, even one that sets IsSelected
    ''' to False; every other property change marks the list as changed.
    ''' </summary>
    Private Sub TemplateList_ItemPropertyChanged(ByVal sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "IsSelected"
                SelectedTemplate = CType(sender, Norrilia.WPFContent.TemplateVM)
            Case Else
                IsChanged = True
        End Select
    End Sub
    ''' <summary>
    ''' After a removal the selection moves to the template now at the removed index, or to the last
    ''' one when the removed template was at the end. Example: with five templates, removing index 4
    ''' leaves four, 4 is not below 4, so index 3 is selected; removing index 1 selects the template
    ''' that slid into index 1. An empty list clears SelectedTemplate.
    ''' </summary>
    Private Sub TemplateList_CollectionChanged(ByVal sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        IsChanged = True
        Export_CanExecute = TemplateList.Count > 0
        If (e.Action = Specialized.NotifyCollectionChangedAction.Remove) AndAlso (TemplateList.Count > 0) Then
            If e.OldStartingIndex < TemplateList.Count Then
                TemplateList(e.OldStartingIndex).IsSelected = True
            Else
                TemplateList.Last.IsSelected = True
            End If
        ElseIf TemplateList.Count = 0 Then
            SelectedTemplate = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Handlers are attached only after the initial load, so loading neither sets IsChanged nor
    ''' moves the selection; that is why Export_CanExecute is computed by hand first.
    ''' </summary>
    Friend Sub New()
        _NewTemplate = New RelayCommand(AddressOf NewTemplate_Execute)
        _Copy = New RelayCommand(AddressOf Copy_Execute, AddressOf Copy_CanExecute)
        _Delete = New RelayCommand(AddressOf Delete_Execute, AddressOf Delete_CanExecute)
        _Rename = New RelayCommand(AddressOf Rename_Execute, AddressOf Rename_CanExecute)
        _Undelete = New RelayCommand(AddressOf Undelete_Execute, AddressOf Undelete_CanExecute)
        _DeletedTemplates = New Stack(Of TemplateVM)

        _TemplateList = New ObservableItemCollection(Of TemplateVM)
        _TemplateListRO = New ReadOnlyObservableCollection(Of TemplateVM)(TemplateList)
        For Each offset As Common.FilterNameList In Common.Workspace.Options.DefinitionsModel
            TemplateList.Add(New TemplateVM(offset))
        Next
        Export_CanExecute = (TemplateList.Count > 0)
        AddHandler TemplateList.CollectionChanged, AddressOf TemplateList_CollectionChanged
        AddHandler TemplateList.ItemPropertyChanged, AddressOf TemplateList_ItemPropertyChanged
        If TemplateListRO.Count > 0 Then
            ' Only SelectedTemplate is assigned; the first template's own IsSelected is not set.
            SelectedTemplate = TemplateListRO.First
        End If
    End Sub

    ''' <summary>
    ''' Writes the template list into Common.Workspace.Options.DefinitionsModel, matching template
    ''' ID to model Key.
    ''' </summary>
    Friend Sub UpdateModel()
        'Update the model by deleting everything that is no longer used, and cloning everything in the VM
        Dim oOld As Common.FilterNameList
        Dim oOpt = Common.Workspace.Options
        ' Removes every model entry whose Key matches no template ID; the loop runs over
        ' CollectionReverseEnumerator rather than DefinitionsModel itself because entries are
        ' removed inside it.
        For Each oOld In New LORDATIX.Collections.CollectionReverseEnumerator(Of Common.FilterNameList)(oOpt.DefinitionsModel)
            If TemplateListRO.Any(
                Function(item)
                    Return (item.ID = oOld.Key)
                End Function
                ) = False Then
                oOpt.DefinitionsModel.Remove(oOld)
            End If
        Next

        For Each oVM In TemplateListRO
            ' A template with no matching entry gets a new FilterNameList added to the model; then
            ' every template's fields are written over its entry, so existing entries are updated
            ' in place.
            If oOpt.DefinitionsModel.TryGetValue(oVM.ID, oOld) = False Then
                oOld = New Common.FilterNameList
                oOpt.DefinitionsModel.Add(oOld)
            End If
            oOld.CenterlineOffsets.SetValues(LinesToArray(oVM.Offsets))
            oOld.Materials.SetValues(LinesToArray(oVM.Materials))
            oOld.Name.SetValue(oVM.Name)
            oOld.Routes.SetValues(LinesToArray(oVM.Routes))
        Next
        oOpt = Nothing
    End Sub

    ''' <summary>
    ''' StringReader.ReadLine splits on CR, LF or CRLF, and zero-length lines are dropped while
    ''' whitespace-only lines are kept. Example: "A" CRLF CRLF "B" LF gives {"A", "B"}; a string
    ''' with no characters gives an empty array, and a null source makes the StringReader
    ''' constructor throw.
    ''' </summary>
    Friend Shared Function LinesToArray(ByVal asSource As String) As String()
        Dim oStrings As New List(Of String)
        Using oReader As New IO.StringReader(asSource)
            Dim sLine As String = String.Empty
            Do
                sLine = oReader.ReadLine
                If sLine Is Nothing Then Exit Do
                If sLine.Length > 0 Then oStrings.Add(sLine)
            Loop
        End Using
        Return oStrings.ToArray
    End Function

End Class
