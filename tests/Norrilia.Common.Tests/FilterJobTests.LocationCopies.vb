Imports Norrilia.Common
Imports Xunit

Partial Public Class ProjectTests

  ''' <summary>
  ''' A copy or portion area whose alignment file is not in the project (as after the file is
  ''' removed): recalculating its positions fails, and a later edit of the area is still reported.
  ''' </summary>
  <Theory>
  <InlineData(eLocationFilterSource.AlignmentDrawingCopy)>
  <InlineData(eLocationFilterSource.AlignmentDrawingPortion)>
  Public Sub AreaWithoutItsAlignmentStillReportsEdits(aeSource As eLocationFilterSource)
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oArea As New LocationFilter()
    oArea.Source.SetValue(aeSource)
    oArea.AlignmentFileKey.SetValue("removed")
    Record.Exception(Sub() oArea.CalculatePositions(mWorkspace.Project.AlignmentFiles))

    Dim sChanged As String = Nothing
    AddHandler oArea.PropertyChanged, Sub(sender, e) sChanged = e.PropertyName
    oArea.Name.SetValue("Lane 2")
    Assert.Equal(oArea.Name.Name, sChanged)
  End Sub

End Class
