' Builds a summary row for one group from a review result: the group name, the result's filter
' issues joined into one text with one issue per line, and comments the user can change.
Imports Norrilia.Common

Public NotInheritable Class FilterReviewIssuesResultVM

  Public ReadOnly Property GroupName As String = ""
  Public ReadOnly Property Issues As String = ""
  Public Property Comments As String = ""

  Public Sub New(asGroupName As String, aoResult As FilterReviewResult)
    _GroupName = asGroupName
    Comments = aoResult.IssuesComments.GetValue()
    ' With no issues, the text falls back to the localized "None" string instead of staying empty.
    If (aoResult.FilterIssues.Count = 0) Then
      _Issues = Languages.Strings.None
      Exit Sub
    End If
    Dim lnI As Int32 = 0
    Dim loSb As New System.Text.StringBuilder
    ' A line break goes only between items, so issues a, b, c give three lines and no trailing
    ' break.
    Do
      loSb.Append(aoResult.FilterIssues(lnI))
      lnI += 1
      If (lnI = aoResult.FilterIssues.Count) Then Exit Do
      loSb.AppendLine()
    Loop
    _Issues = loSb.ToString
  End Sub

End Class
