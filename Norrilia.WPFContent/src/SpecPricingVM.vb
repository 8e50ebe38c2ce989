' Edits a pricing collection as a table of row view models kept in step with the model items.
' Refresh rebuilds the rows from the model, while the add and remove commands change the model and
' the rows together. Copy writes the rows as tab-separated text. Paste reads such text, builds
' fresh model items, replaces the collection only if it read at least one row, and then rebuilds
' the rows through Refresh. The two captions serve both as the copied headers and as the headers
' that paste recognises.
Imports GalaSoft.MvvmLight
Imports Norrilia.Common
Imports Norrilia.Readers
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Norrilia.Languages
Imports LORDATIX.UI.Win
Imports LORDATIX.Collections
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Windows

Public NotInheritable Class SpecPricingVM
  Inherits LORDATIX.ObservableObject

#Region "Properties"

  ''' <summary>
  ''' The four comparison choices, in a fixed order. Rows are given these same instances, found by
  ''' matching Value.
  ''' </summary>
  Public ReadOnly Property Comparisons() As ReadOnlyCollection(Of ListItem(Of eComparison))

  Public ReadOnly Property AllColors() As IReadOnlyCollection(Of ColorVM)

  Private Property Model() As SpecPricingCollection

  Public Property AllowAddRemove() As Boolean

  Private mAllowLinearAdjustment As Boolean
  ''' <summary>
  ''' Decides whether a Linear column appears in copied text and in the default paste column order.
  ''' </summary>
  Public Property AllowLinearAdjustment() As Boolean
    Get
      Return mAllowLinearAdjustment
    End Get
    Friend Set(ByVal value As Boolean)
      SetProperty(mAllowLinearAdjustment, value, NameOf(AllowLinearAdjustment))

    End Set
  End Property

  Private mIsEnabled As Boolean
  Public Property IsEnabled() As Boolean
    Get
      Return mIsEnabled
    End Get
    Set(ByVal value As Boolean)
      If SetProperty(mIsEnabled, value, NameOf(IsEnabled)) Then
        Model.IsEnabled.SetValue(value)
      End If
    End Set
  End Property

  Private mNote As String
  Public Property Note() As String
    Get
      Return mNote
    End Get
    Friend Set(ByVal value As String)
      SetProperty(mNote, value, NameOf(Note))
    End Set
  End Property

  Private mIsNoteVisible As Boolean
  Public Property IsNoteVisible() As Boolean
    Get
      Return mIsNoteVisible
    End Get
    Friend Set(ByVal value As Boolean)
      SetProperty(mIsNoteVisible, value, NameOf(IsNoteVisible))
    End Set
  End Property

  ''' <summary>
  ''' Set from outside. A pasted header must equal this text exactly to be taken as the threshold
  ''' column.
  ''' </summary>
  Public Property ThresholdCaption() As String = ""

  Public Property AdjustmentValueCaption() As String = ""

  Public ReadOnly Property Categories() As ObservableItemCollection(Of SpecPricingCategoryVM)

#Region "TableAddItem"

  Public ReadOnly Property TableAddItem() As RelayCommand = New RelayCommand(AddressOf TableAddItem_Execute)

  ''' <summary>
  ''' The new item joins the model before its row is created, so the row edits an item that is
  ''' already in the collection.
  ''' </summary>
  Private Sub TableAddItem_Execute()
    Dim mpNew As SpecPricing

    mpNew = Model.CreateNew()
    Model.Add(mpNew)

    AddCategoryVM(mpNew)
  End Sub
#End Region

#Region "TableRemoveItem"

  Friend Sub TableRemoveItem_Execute(ByVal item As SpecPricingCategoryVM)
    ' A missing selection is ignored. Otherwise the model item is removed first, then its row.
    If item Is Nothing Then Exit Sub
    Model.Remove(item.Model)
    Categories.Remove(item)

  End Sub

#End Region

#Region "TableCopy"

  Public ReadOnly Property TableCopy() As RelayCommand = New RelayCommand(AddressOf TableCopy_Execute)

  Private Sub TableCopy_Execute()
    CopyGridToClipboard(True)
  End Sub

#End Region

#Region "TableCopyWithoutHeaders"

  Public ReadOnly Property TableCopyWithoutHeaders() As RelayCommand = New RelayCommand(AddressOf TableCopyWithoutHeaders_Execute)

  Private Sub TableCopyWithoutHeaders_Execute()
    CopyGridToClipboard(False)
  End Sub

#End Region

#Region "TablePaste"

  Public ReadOnly Property TablePaste() As RelayCommand = New RelayCommand(AddressOf TablePaste_Execute, AddressOf TablePaste_CanExecute)

  Private Function TablePaste_CanExecute() As Boolean
    If Clipboard.ContainsText Then
      Return True
    Else
      Return False
    End If
  End Function

  Private Sub TablePaste_Execute()
    PasteFromClipboard()
  End Sub

#End Region

#End Region

#Region "Constructors"

  Public Sub New(ByVal aoModel As SpecPricingCollection)
    Model = aoModel

    AllColors = WpfUtils.AllColors

    ' Each choice's text comes from Comparison.ToString, which is the same text that copy writes
    ' and that paste hands to Comparison.Parse.
    Dim moList As Collection(Of ListItem(Of eComparison))
    moList = New Collection(Of ListItem(Of eComparison))
    moList.Add(New ListItem(Of eComparison)(Comparison.ToString(eComparison.GreaterThanOrEqual), eComparison.GreaterThanOrEqual))
    moList.Add(New ListItem(Of eComparison)(Comparison.ToString(eComparison.GreaterThan), eComparison.GreaterThan))
    moList.Add(New ListItem(Of eComparison)(Comparison.ToString(eComparison.LessThan), eComparison.LessThan))
    moList.Add(New ListItem(Of eComparison)(Comparison.ToString(eComparison.LessThanOrEqual), eComparison.LessThanOrEqual))

    Comparisons = New ReadOnlyCollection(Of ListItem(Of eComparison))(moList)


    ' The row list starts empty; Refresh must be called to fill it from the model.
    _Categories = New ObservableItemCollection(Of SpecPricingCategoryVM)

  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  ''' Captions come first so the headers are current, then the enabled flag, then the rows are
  ''' rebuilt one by one from a ToArray snapshot of the model.
  ''' </summary>
  Friend Sub Refresh()

    RefreshCaptions()

    IsEnabled = Model.IsEnabled.GetValue

    Categories.Clear()
    For Each lo In Model.ToArray
      AddCategoryVM(lo)
    Next

  End Sub

  Friend Sub RefreshCaptions()
    Dim moGlbRegion = New RegionInfo(CultureInfo.CurrentCulture.Name)
    ' The currency symbol follows the current culture's region, for example "Adjustment ($)" under
    ' en-US.
    AdjustmentValueCaption = $"Adjustment ({moGlbRegion.CurrencySymbol})"
  End Sub

  Private Sub AddCategoryVM(ByVal aoModel As SpecPricing)
    Dim loCategoryVM As SpecPricingCategoryVM

    ' Assigning through the row's setters also writes each value back into the same model item. A
    ' model comparison that is not among Comparisons leaves the row's comparison as Nothing.
    loCategoryVM = New SpecPricingCategoryVM(aoModel)

    loCategoryVM.AdjustmentIsLinear = aoModel.IsLinear.GetValue
    loCategoryVM.AdjustmentValue = aoModel.BasePrice.GetValue
    loCategoryVM.Comparison = Comparisons.SingleOrDefault(Function(item) item.Value = aoModel.Comparison.GetValue)
    loCategoryVM.Threshold = aoModel.Threshold.GetValue

    Categories.Add(loCategoryVM)
  End Sub

  ''' <summary>
  ''' Writes one line per row, with tab-separated cells in the order comparison, threshold,
  ''' adjustment and, when allowed, the Linear flag. Numbers use the current culture's format, and
  ''' paste parses them with that same culture. For example, a row with threshold 12.5 and
  ''' adjustment -3 gives its comparison text, then 12.5, then -3, followed by True or False when
  ''' linear adjustment is allowed.
  ''' </summary>
  Private Sub CopyGridToClipboard(ByVal abIncludeHeaders As Boolean)
    Dim moSB As Text.StringBuilder

    moSB = New Text.StringBuilder


    If abIncludeHeaders Then
      Dim moColumns = New List(Of String)(6)
      moColumns.Add(Strings.Comparison)
      moColumns.Add(ThresholdCaption)
      moColumns.Add(AdjustmentValueCaption)
      If AllowLinearAdjustment Then moColumns.Add("Linear")

      moSB.AppendLine(String.Join(vbTab, moColumns.ToArray))
    End If

    For Each loVM In Categories

      If loVM.Comparison Is Nothing Then
        moSB.Append("")
      Else
        moSB.Append(loVM.Comparison.Text)
      End If
      moSB.Append(ControlChars.Tab)
      moSB.Append(loVM.Threshold)
      moSB.Append(ControlChars.Tab)
      moSB.Append(loVM.AdjustmentValue)
      If AllowLinearAdjustment Then
        moSB.Append(ControlChars.Tab)
        moSB.Append(loVM.AdjustmentIsLinear)
      End If
      moSB.AppendLine()

    Next

    Try
      ' Passing True keeps the text on the clipboard after the application exits. Any clipboard
      ' failure is swallowed, so in that case copy has no effect.
      Clipboard.SetDataObject(moSB.ToString, True)
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Names the field that each pasted column feeds; Unknown columns are skipped when rows are read.
  ''' </summary>
  Private Enum ePasteItem
    Unknown
    Comparison
    Threshold
    Color
    Adjustment
    LinearAdjustment
  End Enum

  ''' <summary>
  ''' The first line is read as headers, and columns are mapped by exact caption text. When no
  ''' caption matches, the first line is read as data in the column order used by copy.
  ''' Unknown headers are ignored. A cell that fails to parse leaves that field at its default.
  ''' Any exception stops the whole paste, and the model is replaced only after every row has been
  ''' read. With no data rows, nothing is replaced.
  ''' </summary>
  Friend Sub PasteFromClipboard()
    Dim moNewItems As Collection(Of SpecPricing)
    Dim moNewVMs As Collection(Of SpecPricingCategoryVM)
    Dim mlHeaders As List(Of ePasteItem)
    Dim moNew As SpecPricing

    Dim moReader As System.IO.TextReader = Nothing
    Dim msLine As String
    Dim masItems As String()

    moNewItems = New Collection(Of SpecPricing)
    moNewVMs = New Collection(Of SpecPricingCategoryVM)
    Try

      mlHeaders = New List(Of ePasteItem)

      moReader = New IO.StringReader(System.Windows.Forms.Clipboard.GetText())

      'read the first line [the headers]
      msLine = moReader.ReadLine
      masItems = msLine.Split(vbTab)
      For Each ls In masItems
        ' The header list keeps exactly one entry per cell, so entry i maps cell i of every data
        ' line.
        If ls = Strings.Comparison Then
          mlHeaders.Add(ePasteItem.Comparison)
        ElseIf ls = ThresholdCaption Then
          mlHeaders.Add(ePasteItem.Threshold)
        ElseIf ls = AdjustmentValueCaption Then
          mlHeaders.Add(ePasteItem.Adjustment)
        ElseIf ls = "Linear" Then
          mlHeaders.Add(ePasteItem.LinearAdjustment)
        Else
          mlHeaders.Add(ePasteItem.Unknown)
        End If

      Next


      ' The reader is recreated so that the unrecognised first line is read again, this time as
      ' data.
      If Not mlHeaders.Any(Function(h) h <> ePasteItem.Unknown) Then
        mlHeaders = New List(Of ePasteItem) From {ePasteItem.Comparison, ePasteItem.Threshold, ePasteItem.Adjustment}
        If AllowLinearAdjustment Then mlHeaders.Add(ePasteItem.LinearAdjustment)
        moReader.Dispose()
        moReader = New IO.StringReader(System.Windows.Forms.Clipboard.GetText())
      End If

      'process the lines of data
      While True
        msLine = moReader.ReadLine()
        If msLine Is Nothing Then Exit While

        masItems = msLine.Split(vbTab)
        If masItems.Length = 0 Then Continue While

        moNew = Model.CreateNew
        ' The row view model is used only so that its setters write the parsed values into the new
        ' item.
        Dim spvm As New SpecPricingCategoryVM(moNew)
        ' A line with fewer cells than the header list throws when indexed, which ends the paste
        ' before the model is replaced. Extra cells are ignored.
        For i = 0 To mlHeaders.Count - 1
          Select Case mlHeaders(i)
            Case ePasteItem.Adjustment
              Dim ldAdjustment As Double
              If Double.TryParse(masItems(i), ldAdjustment) Then
                spvm.AdjustmentValue = ldAdjustment
              End If

            Case ePasteItem.Comparison
              Dim leComparison = Comparison.Parse(masItems(i))
              spvm.Comparison = Comparisons.SingleOrDefault(Function(item) item.Value = leComparison)

            Case ePasteItem.LinearAdjustment
              Dim lbIsLinear As Boolean
              If Boolean.TryParse(masItems(i), lbIsLinear) Then
                spvm.AdjustmentIsLinear = lbIsLinear
              End If

            Case ePasteItem.Threshold
              Dim lfThreshold As Single
              If Single.TryParse(masItems(i), lfThreshold) Then
                spvm.Threshold = lfThreshold
              End If

          End Select
        Next

        moNewItems.Add(moNew)

      End While

      If moNewItems.Count > 0 Then
        ' The old rows are cleared here, and the new ones are built by Refresh below.
        Categories.Clear()
        Model.Clear()
        For Each loSD In moNewItems
          Model.Add(loSD)
        Next
      End If

    Catch
    Finally
      If moReader IsNot Nothing Then moReader.Dispose()
    End Try

    ' Runs even after a failed or empty paste, rebuilding the rows from whatever the model now
    ' holds.
    Refresh()
  End Sub

#End Region

End Class
