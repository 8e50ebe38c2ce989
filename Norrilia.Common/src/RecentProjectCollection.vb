' Keeps the recent-project list, newest first, where each entry pairs a source path with its
' recovery folder. PromoteItem and RemoveWorkingPath change the list and then save the workspace
' options, while Contains and ItemByFile look entries up by source path.
Imports System.Collections.ObjectModel

Public NotInheritable Class RecentProject
  Public Sub New()
    OriginalPath = String.Empty
    RecoveryFolder = String.Empty
  End Sub

  Public Property OriginalPath() As String
  Public Property RecoveryFolder() As String
End Class

Public NotInheritable Class RecentProjectCollection
  Inherits Collection(Of RecentProject)

  Public Sub New()

  End Sub

#Region " Methods "
  Friend Sub PromoteItem(ByVal aSourcePath As String, ByVal aWorkingPath As String)
    'If the source path is already in the list, move it to the top.  Otherwise, add a new item to
    'the top of list.
    Dim loItem As RecentProject

    ' Walking backwards lets RemoveAt run without skipping entries; any entry matching either
    ' path, ignoring case, is dropped, so promoting B in [A, B] gives [B, A].
    For liIndex As Integer = Me.Count - 1 To 0 Step -1
      If String.Equals(Me(liIndex).OriginalPath, aSourcePath, System.StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Me(liIndex).RecoveryFolder, aWorkingPath, System.StringComparison.OrdinalIgnoreCase) Then
        Me.RemoveAt(liIndex)
      End If
    Next

    loItem = New RecentProject
    loItem.OriginalPath = aSourcePath
    loItem.RecoveryFolder = aWorkingPath
    Me.Insert(0, loItem)

    Workspace.Options.Save()
  End Sub

  Friend Sub RemoveWorkingPath(ByVal aWorkingPath As String)

    For Each loItem In Me
      If String.Equals(loItem.RecoveryFolder, aWorkingPath, System.StringComparison.OrdinalIgnoreCase) Then
        loItem.RecoveryFolder = String.Empty
        ' An entry that still has a source path is kept with its recovery folder cleared; one
        ' without is removed, and the loop exits at once so enumeration never continues after the
        ' removal.
        If Not String.IsNullOrEmpty(loItem.OriginalPath) Then
          Exit For
        Else
          Me.Remove(loItem)
          Exit For
        End If
      End If
    Next

    Workspace.Options.Save()
  End Sub
#End Region

  Public Function Contains(ByVal asFile As String) As Boolean
    ' Unlike the methods above, these lookups compare with = instead of ignoring case, and
    ' SingleOrDefault throws when more than one entry matches.
    Return Me.Any(Function(item) item.OriginalPath = asFile)
  End Function

  Public Function ItemByFile(ByVal asFile As String) As RecentProject
    Return Me.SingleOrDefault(Function(item) item.OriginalPath = asFile)
  End Function

End Class
