Imports System.Windows.Input

''' <summary>One toolbar button: its tooltip, its 16 px image (a pack path) and its command.</summary>
Public NotInheritable Class ButtonVM
    Public Property Tooltip As String
    Public Property ImagePath As String
    Public Property Command As ICommand
End Class
