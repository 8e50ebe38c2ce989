' Presents one compactor data spec to a view and moves its per-pass targets to and from the
' clipboard as tab-separated text. UpdateData refills the overall and QC target view models and
' rebuilds PassTargets, with one SpecTargetSinglePassVM for each source pass target. Copying
' writes an optional header row, then one row for each pass. Pasting reads the first line as
' headers to find where each known column sits, then updates existing passes whose Pass number
' matches. Paste never adds or removes passes, so UpdateData must already have filled PassTargets.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Text

Imports GalaSoft.MvvmLight.CommandWpf

Imports LORDATIX.Common
Imports LORDATIX.UI.Win

Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports System.IO
Imports Norrilia.Languages

Public NotInheritable Class DataSpecSingleCompactorVM
  Inherits ContentVM

#Region " Types and Constants "

#End Region

#Region " Instance Data "

#End Region

#Region " Properties "
  ''' <summary>
  ''' Filled from the spec's Overall section; its MinValueCaption and MaxValueCaption also label the
  ''' value columns of the copied header row.
  ''' </summary>
  Public ReadOnly Property SpecTargetSingle As SpecTargetVM

  Public ReadOnly Property SpecTargetSingleQC As SpecTargetSingleQCVM

  ''' <summary>
  ''' Created once in the constructor and refilled by UpdateData; paste only edits the items already
  ''' here.
  ''' </summary>
  Public ReadOnly Property PassTargets As Collection(Of SpecTargetSinglePassVM)
  Public Property SelectedPassTarget As SpecTargetSinglePassVM

#End Region

#Region " Methods "
  ''' <summary>
  ''' The Boolean command parameter decides whether the header row is written.
  ''' </summary>
  Public ReadOnly Property CopyToClipboard As New RelayCommand(Of Boolean)(AddressOf CopyToClipboardExecute)

  ''' <summary>
  ''' Each row has seven tab-separated cells: pass, min comparison text, min value, max comparison
  ''' text, max value, cumulative percentage and summary.
  ''' </summary>
  Public Sub CopyToClipboardExecute(ByVal abIncludeHeaders As Boolean)
    ' Set the Clipboard data.

    Dim lstHeaders As List(Of String)
    Dim lsb As StringBuilder
    lsb = New StringBuilder()

    If abIncludeHeaders Then
      lstHeaders = New List(Of String)
      lstHeaders.Add(Strings.Pass)
      lstHeaders.Add("Minimum Comparison")
      lstHeaders.Add(Me.SpecTargetSingle.MinValueCaption)
      lstHeaders.Add("Maximum Comparison")
      lstHeaders.Add(Me.SpecTargetSingle.MaxValueCaption)
      lstHeaders.Add(Strings.AcceptancePercentage)
      lstHeaders.Add(Strings.Summary)
      ' The header row gets no line break here; one is added only when data rows follow, so
      ' headers with no passes give a single unterminated line.
      lsb.Append(String.Join(ControlChars.Tab, lstHeaders.ToArray()))
    End If


    ' With no passes the text is the header row alone, or empty when headers are off.
    If Me.PassTargets.Count > 0 Then
      If abIncludeHeaders Then
        lsb.AppendLine()
      End If

      For Each loTarget As SpecTargetSinglePassVM In Me.PassTargets
        lsb.Append(loTarget.Pass)
        lsb.Append(ControlChars.Tab)
        lsb.Append(loTarget.MinComparison.Text)
        lsb.Append(ControlChars.Tab)
        lsb.Append(loTarget.MinValue)
        lsb.Append(ControlChars.Tab)
        lsb.Append(loTarget.MaxComparison.Text)
        lsb.Append(ControlChars.Tab)
        lsb.Append(loTarget.MaxValue)
        lsb.Append(ControlChars.Tab)
        lsb.Append(loTarget.CumulativePercentage)
        lsb.Append(ControlChars.Tab)
        lsb.Append(loTarget.CumulativeSummary)
        ' Every data row ends with a line break, so copied text always ends with one when passes
        ' exist.
        lsb.AppendLine()
      Next
    End If

    ' Writes through System.Windows.Clipboard, while paste reads through
    ' System.Windows.Forms.Clipboard.
    Clipboard.SetText(lsb.ToString)
  End Sub

  Public ReadOnly Property PasteFromClipboard As New RelayCommand(AddressOf PasteFromClipboardExecute)

  ''' <summary>
  ''' Kinds of header cell that paste recognizes; Unknown is never stored in the column map.
  ''' </summary>
  Private Enum eColumn
    Unknown
    Pass
    MinComp
    MinValue
    MaxComp
    MaxValue
    Acceptance
  End Enum

  ''' <summary>
  ''' Silently ignores any failure, keeping whatever rows were already applied before the exception.
  ''' </summary>
  Public Sub PasteFromClipboardExecute()
    Try
      Using loText As New StringReader(System.Windows.Forms.Clipboard.GetText())
        Dim lsLine As String
        ' If the clipboard holds no text, this returns Nothing, the Split below throws, and the
        ' Catch ends the paste with nothing changed.
        lsLine = loText.ReadLine

        Dim lasLineItems As String()
        lasLineItems = lsLine.Split(ControlChars.Tab)

        Dim ldicColumnsPresent As Dictionary(Of eColumn, Integer)
        ldicColumnsPresent = New Dictionary(Of eColumn, Integer)(lasLineItems.Length)

        Dim lsUpper As String
        ' The first matching test wins, so a cell equal to Strings.MinComp is never tried against
        ' the Minimum prefix. Unrecognized cells are skipped. Two cells of the same kind make
        ' Dictionary.Add throw, which aborts the whole paste.
        For lnIndex As Integer = 0 To lasLineItems.Length - 1
          lsUpper = lasLineItems(lnIndex).Trim.ToUpperInvariant
          If Not String.IsNullOrWhiteSpace(lsUpper) Then
            If lsUpper.Equals(Strings.Pass, StringComparison.OrdinalIgnoreCase) Then
              ldicColumnsPresent.Add(eColumn.Pass, lnIndex)

            ElseIf lsUpper.Equals(Strings.MinComp, StringComparison.OrdinalIgnoreCase) Then
              ldicColumnsPresent.Add(eColumn.MinComp, lnIndex)

            ElseIf lsUpper.Equals(Strings.MaxComp, StringComparison.OrdinalIgnoreCase) Then
              ldicColumnsPresent.Add(eColumn.MaxComp, lnIndex)

            ElseIf lsUpper.StartsWith(Strings.Minimum, StringComparison.OrdinalIgnoreCase) Then
              ldicColumnsPresent.Add(eColumn.MinValue, lnIndex)

            ElseIf lsUpper.StartsWith(Strings.Maximum, StringComparison.OrdinalIgnoreCase) Then
              ldicColumnsPresent.Add(eColumn.MaxValue, lnIndex)

            ElseIf lsUpper.StartsWith(Strings.Acceptance, StringComparison.OrdinalIgnoreCase) Then
              ldicColumnsPresent.Add(eColumn.Acceptance, lnIndex)

            End If

          End If

        Next

        Dim lnPass As Integer
        Dim lnIndexPresent As Integer
        Dim loTarget As SpecTargetSinglePassVM = Nothing

        ' Every line after the header is treated as one data row; StringReader yields no extra
        ' empty line for a trailing line break.
        lsLine = loText.ReadLine

        Do While Not lsLine Is Nothing
          lasLineItems = lsLine.Split(ControlChars.Tab)
          If lasLineItems.Length <> 0 Then

            ' Without a Pass column no row can find a target, so nothing is pasted.
            If ldicColumnsPresent.TryGetValue(eColumn.Pass, lnIndexPresent) Then
              If Int32.TryParse(lasLineItems(lnIndexPresent), lnPass) Then
                ' For example, a row starting "3" with Pass in column 0 selects the pass numbered
                ' 3; an unknown number gives Nothing and the row is skipped. If two passes share a
                ' number, SingleOrDefault throws and the paste stops.
                loTarget = Me.PassTargets.SingleOrDefault(Function(item As SpecTargetSinglePassVM) item.Pass = lnPass)
              End If
            End If

            If Not loTarget Is Nothing Then

              If ldicColumnsPresent.TryGetValue(eColumn.Acceptance, lnIndexPresent) Then
                ' A row shorter than a mapped column index throws IndexOutOfRangeException here or
                ' below, which stops the paste at that row.
                loTarget.CumulativePercentage = lasLineItems(lnIndexPresent)
              End If

              If ldicColumnsPresent.TryGetValue(eColumn.MaxComp, lnIndexPresent) Then
                Dim loComp As ListItem(Of eComparison)
                ' Matches the cell against the display Text exactly; unmatched text falls back to
                ' the item whose Value is 0, or Nothing if there is none.
                loComp = loTarget.MaxComparisons.SingleOrDefault(Function(item As ListItem(Of eComparison)) item.Text = lasLineItems(lnIndexPresent))
                If loComp Is Nothing Then
                  loComp = loTarget.MaxComparisons.SingleOrDefault(Function(item As ListItem(Of eComparison)) item.Value = 0)
                End If
                loTarget.MaxComparison = loComp
              End If

              If ldicColumnsPresent.TryGetValue(eColumn.MaxValue, lnIndexPresent) Then
                loTarget.MaxValue = lasLineItems(lnIndexPresent)
              End If

              If ldicColumnsPresent.TryGetValue(eColumn.MinComp, lnIndexPresent) Then
                Dim loComp As ListItem(Of eComparison)
                loComp = loTarget.MinComparisons.SingleOrDefault(Function(item As ListItem(Of eComparison)) item.Text = lasLineItems(lnIndexPresent))
                If loComp Is Nothing Then
                  loComp = loTarget.MinComparisons.SingleOrDefault(Function(item As ListItem(Of eComparison)) item.Value = 0)
                End If
                loTarget.MinComparison = loComp
              End If

              If ldicColumnsPresent.TryGetValue(eColumn.MinValue, lnIndexPresent) Then
                loTarget.MinValue = lasLineItems(lnIndexPresent)
              End If

            End If

          End If

          ' Reset so a later row whose pass fails to parse cannot write into this row's target.
          loTarget = Nothing
          lsLine = loText.ReadLine
        Loop

      End Using
    Catch ex As Exception
    End Try

  End Sub

#End Region


#Region " Constructor "
  ''' <summary>
  ''' Creates empty children so every property is non-null before the first UpdateData.
  ''' </summary>
  Public Sub New()

    Me._SpecTargetSingle = New SpecTargetVM()
    Me._SpecTargetSingleQC = New SpecTargetSingleQCVM()
    Me._PassTargets = New Collection(Of SpecTargetSinglePassVM)()

  End Sub
#End Region

  ''' <summary>
  ''' aoDataSpec must not be Nothing; every earlier pass view model is discarded and replaced in
  ''' source order.
  ''' </summary>
  Public Sub UpdateData(ByVal aoDataSpec As DataSpecIcmv)
    Me.SpecTargetSingle.UpdateData(aoDataSpec.Overall)
    Me.SpecTargetSingleQC.UpdateData(aoDataSpec.QualityControl)

    Dim loTarget As SpecTargetSinglePassVM
    Me.PassTargets.Clear()
    For Each loTargetCompactor As SpecTargetCompactor In aoDataSpec.PassTargets
      loTarget = New SpecTargetSinglePassVM()
      loTarget.UpdateData(loTargetCompactor)
      Me.PassTargets.Add(loTarget)
    Next
  End Sub

End Class
