Imports Norrilia.WPFContent

Public NotInheritable Class FilterGroupListV

    ''' <summary>
    ''' A group in the filter group list was doubleclicken(which means start editing)
    ''' </summary>
    Friend Event GroupDoubleClicked As EventHandler

    Friend Sub New(aoViewModel As FilterGroupListVM)
        InitializeComponent()

        ucGroupList.DataContext = aoViewModel.WPFModel

        AddHandler ucGroupList.GroupDoubleClicked, AddressOf Group_DoubleClicked

    End Sub

    Private Sub Group_DoubleClicked(sender As Object, e As EventArgs)

        ' Re-raised with this control as sender and no event args, so handlers must not rely on e.
        RaiseEvent GroupDoubleClicked(Me, Nothing)

    End Sub

End Class
