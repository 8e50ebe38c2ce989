' Presents a collection of spec thresholds as an editable table for WPF binding. Each model
' threshold becomes a SpecThresholdCategoryVM in Categories, with its comparison and colour
' matched against the fixed Comparisons list and the shared AllColors list. The constructor only
' fills those lookup lists, so Refresh must run before Categories reflects the model; Refresh then
' rebuilds every row from it. The add and remove commands change the model and Categories
' together, and Copy writes the rows as tab-separated text with an optional header line. Paste
' parses such text, replaces the model's contents and then calls Refresh to rebuild the rows.
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Collections.ObjectModel
Imports System.Text
Imports LORDATIX.UI.Win

Public Class SpecThresholdsVM
    Inherits LORDATIX.ObservableObject

    ''' <summary>
    ''' Filled once in the constructor with four entries whose display text comes from
    ''' Comparison.ToString. Rows pick their comparison from here by value, so a model comparison
    ''' outside these four leaves the row with none.
    ''' </summary>
    Public ReadOnly Property Comparisons As ReadOnlyCollection(Of LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison))
    Public ReadOnly Property AllColors As IReadOnlyCollection(Of ColorVM)
    ''' <summary>
    ''' Set only in the constructor. The commands, Refresh and the IsEnabled setter all read or
    ''' write it, so it must not be Nothing.
    ''' </summary>
    Private Property Model As Norrilia.Common.SpecThresholdCollection
    Public Property AllowAddRemove As Boolean

    Public Property CanEditThresholdInfo As Boolean
        Get
            Return mCanEditThresholdInfo
        End Get
        Friend Set(value As Boolean)
            SetProperty(mCanEditThresholdInfo, value)
        End Set
    End Property
    Private mCanEditThresholdInfo As Boolean

    Public Property CanEditColor As Boolean
        Get
            Return mCanEditColor
        End Get
        Friend Set(value As Boolean)
            SetProperty(mCanEditColor, value)
        End Set
    End Property
    Private mCanEditColor As Boolean


    Public Property CanRename As Boolean
        Get
            Return mCanRename
        End Get
        Friend Set(value As Boolean)
            SetProperty(mCanRename, value)
        End Set
    End Property
    Private mCanRename As Boolean

    Public Property IsNameVisible As Boolean
        Get
            Return mIsNameVisible
        End Get
        Set(value As Boolean)
            SetProperty(mIsNameVisible, value)
        End Set
    End Property
    Private mIsNameVisible As Boolean = True

    Public Property IsEnabled As Boolean
        Get
            Return mIsEnabled
        End Get
        Set(value As Boolean)
            ' The value is copied to Model.IsEnabled only when SetProperty returns True. When
            ' Refresh assigns the model's own value, the write stores what was already there.
            If SetProperty(mIsEnabled, value) Then
                Model.IsEnabled.SetValue(value)
            End If
        End Set
    End Property
    Private mIsEnabled As Boolean

    Public Property Name As String
        Get
            Return mName
        End Get
        Friend Set(value As String)
            SetProperty(mName, value)
        End Set
    End Property
    Private mName As String

    Public Property Note As String
        Get
            Return mNote
        End Get
        Friend Set(value As String)
            SetProperty(mNote, value)
        End Set
    End Property
    Private mNote As String

    Public Property IsNoteVisible As Boolean
        Get
            Return mIsNoteVisible
        End Get
        Friend Set(value As Boolean)
            SetProperty(mIsNoteVisible, value)
        End Set
    End Property
    Private mIsNoteVisible As Boolean


    ''' <summary>
    ''' Header text for the threshold column. Copy writes it as the third header and Paste matches
    ''' header cells against it, so both must see the same caption for a round trip.
    ''' </summary>
    Public Property ThresholdCaption As String = ""

    Public ReadOnly Property Categories As LORDATIX.Collections.ObservableItemCollection(Of SpecThresholdCategoryVM)
    Public Property SelectedCategory As SpecThresholdCategoryVM
        Get
            Return mSelectedCategory
        End Get
        Set(value As SpecThresholdCategoryVM)
            SetProperty(mSelectedCategory, value)
        End Set
    End Property
    Private mSelectedCategory As SpecThresholdCategoryVM

    Public ReadOnly Property TableAddItem As New RelayCommand(AddressOf TableAddItem_Execute)
    ''' <summary>
    ''' The new threshold is added to the model before its row is built, so the model and Categories
    ''' keep the same order, with the new row last.
    ''' </summary>
    Private Sub TableAddItem_Execute()
        Dim loModel As Norrilia.Common.SpecThreshold
        loModel = Model.CreateNew()
        Me.Model.Add(loModel)
        AddCategoryVM(loModel)
    End Sub

    ''' <summary>
    ''' Nothing is ignored. Otherwise the row's model leaves the collection first, and then the row
    ''' leaves Categories.
    ''' </summary>
    Friend Sub TableRemoveItem_Execute(item As SpecThresholdCategoryVM)
        If item IsNot Nothing Then
            Me.Model.Remove(item.Model)
            Me.Categories.Remove(item)
        End If
    End Sub

    Public ReadOnly Property TableCopy As New RelayCommand(AddressOf TableCopy_Execute)
    Private Sub TableCopy_Execute()
        CopyGridToClipboard(True)
    End Sub

    Public ReadOnly Property TableCopyWithoutHeaders As New RelayCommand(AddressOf TableCopyWithoutHeaders_Execute)
    Private Sub TableCopyWithoutHeaders_Execute()
        CopyGridToClipboard(False)
    End Sub

    Public ReadOnly Property TablePaste As New RelayCommand(AddressOf TablePaste_Execute, AddressOf TablePaste_CanExecute)
    ''' <summary>
    ''' Checks the WPF clipboard for text, while PasteFromClipboard reads it through the Windows
    ''' Forms clipboard.
    ''' </summary>
    Private Function TablePaste_CanExecute() As Boolean
        If System.Windows.Clipboard.ContainsText Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub TablePaste_Execute()
        PasteFromClipboard()
    End Sub

    Public Sub New(aoModel As Norrilia.Common.SpecThresholdCollection)
        Me.Model = aoModel
        Me._AllColors = WpfUtils.AllColors

        Dim loComparisons = New Collection(Of ListItem(Of Norrilia.Readers.eComparison))
        loComparisons.Add(New ListItem(Of Norrilia.Readers.eComparison)(Norrilia.Common.Comparison.ToString(Norrilia.Readers.eComparison.LessThanOrEqual), Norrilia.Readers.eComparison.LessThanOrEqual))
        loComparisons.Add(New ListItem(Of Norrilia.Readers.eComparison)(Norrilia.Common.Comparison.ToString(Norrilia.Readers.eComparison.GreaterThanOrEqual), Norrilia.Readers.eComparison.GreaterThanOrEqual))
        loComparisons.Add(New ListItem(Of Norrilia.Readers.eComparison)(Norrilia.Common.Comparison.ToString(Norrilia.Readers.eComparison.Between), Norrilia.Readers.eComparison.Between))
        loComparisons.Add(New ListItem(Of Norrilia.Readers.eComparison)(Norrilia.Common.Comparison.ToString(Norrilia.Readers.eComparison.NotBetween), Norrilia.Readers.eComparison.NotBetween))
        Me._Comparisons = New ReadOnlyCollection(Of ListItem(Of Norrilia.Readers.eComparison))(loComparisons)

        ' Categories stays empty until Refresh is called.
        Me._Categories = New LORDATIX.Collections.ObservableItemCollection(Of SpecThresholdCategoryVM)
    End Sub

    ''' <summary>
    ''' Discards every existing row view model and builds a new one for each model item, in model
    ''' order.
    ''' </summary>
    Friend Sub Refresh()

        Me.IsEnabled = Me.Model.IsEnabled.GetValue

        Me.Categories.Clear()

        Dim las = Me.Model.ToArray

        For Each loModel In las
            AddCategoryVM(loModel)
        Next


    End Sub

    Private Sub AddCategoryVM(aoModel As Norrilia.Common.SpecThreshold)
        ' The assignments below run with the item's events switched off. Events are switched back
        ' on before the row joins Categories.
        aoModel.AllowEvents = False
        Dim loModel = New SpecThresholdCategoryVM(aoModel)
        ' SingleOrDefault yields Nothing when no entry matches and throws if more than one does;
        ' Comparisons holds each value only once.
        loModel.Comparison = Me.Comparisons.SingleOrDefault(Function(item) item.Value = aoModel.Comparison.GetValue)
        loModel.Name = aoModel.Name.ToString
        ' Colours are matched by packed ARGB integer, so a model colour with A=255, R=255, G=0,
        ' B=0 selects the palette entry whose brush has those same four channels. An unmatched
        ' colour leaves SelectedColor Nothing.
        Dim lnARGB As Integer = aoModel.Color.GetValue.ToArgb
        loModel.SelectedColor = Me.AllColors.SingleOrDefault(Function(item) item.Brush.Color.ToARGB = lnARGB)
        loModel.Threshold = aoModel.Threshold.GetValue
        aoModel.AllowEvents = True

        Me.Categories.Add(loModel)
    End Sub


    ''' <summary>
    ''' Writes one tab-separated line per row in the column order name, comparison, threshold,
    ''' colour. The optional header line uses the same order, with ThresholdCaption naming the third
    ''' column.
    ''' </summary>
    Private Sub CopyGridToClipboard(ByVal abIncludeHeaders As Boolean)


        Dim loString As New StringBuilder
        If abIncludeHeaders Then
            Dim las As New List(Of String)(4)
            las.Add(Norrilia.Languages.Strings.Name)
            las.Add(Norrilia.Languages.Strings.Comparison)
            las.Add(Me.ThresholdCaption)
            las.Add(Norrilia.Languages.Strings.Color)
            loString.AppendLine(String.Join(vbTab, las.ToArray))
        End If

        For Each loCat In Me.Categories
            loString.Append(loCat.Name)
            loString.Append(ControlChars.Tab)
            ' A row with no comparison or colour still gets an empty field, so every line keeps
            ' four fields and Paste can index the columns by position.
            If loCat.Comparison Is Nothing Then
                loString.Append("")
            Else
                loString.Append(loCat.Comparison.Text)
            End If
            loString.Append(ControlChars.Tab)
            ' Threshold is formatted with the current culture, the same culture Single.TryParse
            ' uses when pasting.
            loString.Append(loCat.Threshold)
            loString.Append(ControlChars.Tab)
            If loCat.SelectedColor Is Nothing Then
                loString.Append("")
            Else
                loString.Append(loCat.SelectedColor.Text)
            End If
            loString.AppendLine()
        Next

        ' Passing True keeps the text on the clipboard after the application exits. Any clipboard
        ' exception is swallowed, so the copy simply does nothing.
        Try
            System.Windows.Clipboard.SetDataObject(loString.ToString, True)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' All new model items are built first, and the model is replaced only after the last line is
    ''' read. Any exception before that point leaves the model untouched, and Refresh runs whether
    ''' or not the paste succeeded.
    ''' </summary>
    Friend Sub PasteFromClipboard()
        Dim lasText As String
        Dim lasItems() As String
        Dim loSr As System.IO.StringReader = Nothing
        Dim lasPasteItems As List(Of ePasteItem)
        Dim loItem As Norrilia.Common.SpecThreshold
        Dim loAllItems As New Collection(Of Norrilia.Common.SpecThreshold)
        Dim loAllVMs As New Collection(Of SpecThresholdCategoryVM)

        Try

            lasPasteItems = New List(Of ePasteItem)

            Dim loText = System.Windows.Forms.Clipboard.GetText
            loSr = New System.IO.StringReader(loText)
            ' The first line is read as the header row, and each column's role comes from its
            ' position there. If it holds none of the name, comparison or colour headers, the
            ' text is taken as having no headers and is read again from the start in the copy
            ' column order. Empty clipboard text makes ReadLine return Nothing, so the Split
            ' throws and the catch turns the paste into a no-op.
            lasText = loSr.ReadLine
            lasItems = lasText.Split({ControlChars.Tab})
            ' Each header cell sets the column role at the same index. Unrecognised cells become
            ' Unknown so later indexes stay aligned; for example, the header Id<tab>Name gives
            ' Unknown, Name and takes each name from the second field.
            For Each lsName In lasItems
                If lsName = Norrilia.Languages.Strings.Name Then
                    lasPasteItems.Add(ePasteItem.Name)
                ElseIf lsName = Norrilia.Languages.Strings.Comparison Then
                    lasPasteItems.Add(ePasteItem.Comparison)
                ElseIf lsName = Me.ThresholdCaption Then
                    lasPasteItems.Add(ePasteItem.Threshold)
                ElseIf lsName = Norrilia.Languages.Strings.Color Then
                    lasPasteItems.Add(ePasteItem.Color)
                Else
                    lasPasteItems.Add(ePasteItem.Unknown)
                End If
            Next
            ' The threshold caption on its own does not count as a header row.
            If Not lasPasteItems.Exists(Function(item) item = ePasteItem.Name OrElse item = ePasteItem.Comparison OrElse item = ePasteItem.Color) Then
                lasPasteItems = New List(Of ePasteItem) From {ePasteItem.Name, ePasteItem.Comparison, ePasteItem.Threshold, ePasteItem.Color}
                loSr.Dispose()
                loSr = New System.IO.StringReader(loText)
            End If


            While True

                ' When a header row was found it has already been consumed, so this starts at the
                ' first data row.
                lasText = loSr.ReadLine

                If lasText Is Nothing Then Exit While

                lasItems = lasText.Split({ControlChars.Tab})
                If lasItems.Length = 0 Then Continue While

                ' Each data line gets a fresh model item from CreateNew, and its fields are
                ' assigned through a row view model built on that item. Only the item is kept;
                ' Refresh later builds the rows from the items.
                loItem = Me.Model.CreateNew


                Dim loNewVM As New SpecThresholdCategoryVM(loItem)
                ' Each line must have at least as many fields as there are column roles. A shorter
                ' line throws on indexing, and the catch abandons the whole paste with the model
                ' unchanged. Extra trailing fields are ignored.
                For lnIndex = 0 To lasPasteItems.Count - 1
                    Dim lePaste = lasPasteItems(lnIndex)



                    Select Case lePaste
                        Case ePasteItem.Color
                            Dim loColor As System.Windows.Media.Color
                            ' A colour name that fails to convert, or that matches no palette
                            ' entry, leaves the colour unset rather than failing the line.
                            If WpfUtils.ConvertNameToColor(lasItems(lnIndex), loColor) Then
                                loNewVM.SelectedColor = AllColors.SingleOrDefault(Function(item) item.Brush.Color = loColor)
                            End If
                        Case ePasteItem.Comparison
                            Dim leValue = Norrilia.Common.Comparison.Parse(lasItems(lnIndex))

                            loNewVM.Comparison = Me.Comparisons.SingleOrDefault(Function(item) item.Value = leValue)
                        Case ePasteItem.Name
                            loNewVM.Name = lasItems(lnIndex)
                        Case ePasteItem.Threshold
                            Dim lrThreshold As Single
                            ' Text that does not parse as a Single under the current culture
                            ' leaves the threshold as CreateNew produced it.
                            If Single.TryParse(lasItems(lnIndex), lrThreshold) Then
                                loNewVM.Threshold = lrThreshold
                            End If
                        Case Else

                    End Select
                Next

                loAllItems.Add(loItem)


            End While


            ' Text with no data lines leaves the model as it was. Otherwise the model's contents
            ' are replaced wholesale by the pasted items, in pasted order.
            If loAllItems.Count > 0 Then
                Me.Categories.Clear()
                Me.Model.Clear()
                For Each loItem In loAllItems
                    Me.Model.Add(loItem)
                Next
            End If

        Catch
        Finally
            If loSr IsNot Nothing Then loSr.Dispose()
        End Try

        ' Runs after success or failure, rebuilding Categories from whatever the model now holds.
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Column roles, indexed by field position in PasteFromClipboard. Fields in Unknown columns are
    ''' skipped.
    ''' </summary>
    Private Enum ePasteItem
        Unknown
        Name
        Comparison
        Threshold
        Color
    End Enum

End Class
