' Wraps a file for a checkable selection list. Path, date and size are copied once, and only the
' check state is an observable property.
Imports GalaSoft.MvvmLight.Messaging
Imports Norrilia.Common
Imports Norrilia.Readers
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Public NotInheritable Class TccSelectionVM
    Inherits ObservableObject

    Public ReadOnly Property Path As String

    Public ReadOnly Property [FileDate] As Date

    ''' <summary>
    ''' Size in KB
    ''' </summary>
    Public ReadOnly Property SizeKB As Integer

    Private mIsChecked As Boolean

    Public Property IsChecked As Boolean
        Get
            Return mIsChecked
        End Get
        Set(ByVal value As Boolean)
            [Set](mIsChecked, value)
        End Set
    End Property

    Public Sub New(ByVal aoFile As TccFile)
        _Path = aoFile.Path
        _FileDate = aoFile.FileDate
        ' Integer division truncates, so 1536 bytes gives 1 and anything under 1024 bytes gives 0.
        _SizeKB = aoFile.Size \ 1024
        IsChecked = True
    End Sub


End Class
