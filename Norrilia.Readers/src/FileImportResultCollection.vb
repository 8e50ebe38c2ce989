' Holds the per-file import results and turns them into a readable report with one block of lines
' per file. The report is built by walking the list backwards and inserting each line at the start
' of the buffer, so the finished text still lists files in collection order. A file's friendly
' name is used when present, otherwise its filename.
Imports System.Text


''' <summary>
''' Collection of file import results.
''' </summary>
Public NotInheritable Class FileImportResultCollection
  Inherits ObjectModel.Collection(Of FileImportResult)

  Public Function HasSuccess() As Boolean
    ' True as soon as any one file succeeded; an empty collection gives False.
    Return Me.Any(Function(item As FileImportResult) item.Result = eFileImportResult.Success)
  End Function

  Public Function ResultsToString() As String
    Dim resultString As New StringBuilder
    ' Iterating from the end and inserting at position 0 restores forward order. For Success the
    ' lines are inserted in reverse, so the output reads: header, found, invalid, duplicates,
    ' added.
    For i As Integer = Me.Count - 1 To 0 Step -1
      Dim displayName As String = Me.Item(i).FriendlyName
      If (String.IsNullOrEmpty(displayName)) Then
        displayName = Me.Item(i).Filename
      End If

      ' A result value with no matching Case adds no line for that file.
      Select Case Me.Item(i).Result
        Case eFileImportResult.FileNotFound
          resultString.Insert(0, displayName & " - File not found." & vbCrLf)
        Case eFileImportResult.CoordinateProcessingFailed
          resultString.Insert(0, displayName & " - " & Languages.Strings.FileImportResultCoordinateProcessingFailed & vbCrLf)
        Case eFileImportResult.Failed
          resultString.Insert(0, displayName & " - " & Languages.Strings.FileImportResultFailed & vbCrLf)
        Case eFileImportResult.LookupTableFull
          resultString.Insert(0, displayName & " - " & Languages.Strings.FileImportResultLookupTableFull & vbCrLf)
        Case eFileImportResult.NoValidData
          resultString.Insert(0, displayName & " - " & Languages.Strings.FileImportResultNoValidData & vbCrLf)
        Case eFileImportResult.Success
          resultString.Insert(0, "    Data added: " & Me.Item(i).NumAdded & vbCrLf)
          ' The integer count is the condition itself, so any nonzero count is True and the line
          ' is left out only when the count is zero; the invalid-coordinates check below works the
          ' same way.
          If (Me.Item(i).NumDuplicates) Then
            resultString.Insert(0, "    Duplicate data not added: " & Me.Item(i).NumDuplicates & vbCrLf)
          End If
          If (Me.Item(i).NumInvalidCoordinates) Then
            resultString.Insert(0, "    Data with invalid coordinates: " & Me.Item(i).NumInvalidCoordinates & vbCrLf)
          End If
          resultString.Insert(0, "    Data found: " & Me.Item(i).NumDataFound & vbCrLf)
          resultString.Insert(0, displayName & " - Success." & vbCrLf)
        Case eFileImportResult.Undefined
          resultString.Insert(0, displayName & " - " & Languages.Strings.FileImportResultUndefined & vbCrLf)
        Case eFileImportResult.UserCanceled
          resultString.Insert(0, displayName & " - " & Languages.Strings.Canceled & vbCrLf)
        Case eFileImportResult.Redundant
          resultString.Insert(0, displayName & " - Redundant." & vbCrLf)
        Case eFileImportResult.Incompatible
          resultString.Insert(0, displayName & " - Not compatible with existing data." & vbCrLf)
      End Select
    Next
    Return resultString.ToString
  End Function


#Region "Constructors"

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Fills the collection with aiCapacity new default results rather than only reserving room; zero
  ''' or a negative value leaves it empty.
  ''' </summary>
  Public Sub New(ByVal aiCapacity As Integer)
    For lCount As Integer = 1 To aiCapacity
      Me.Add(New FileImportResult)
    Next
  End Sub

#End Region 'Constructors

End Class
