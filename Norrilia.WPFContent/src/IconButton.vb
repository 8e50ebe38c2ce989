Namespace Global.Norrilia

    ''' <summary>A button that shows its Icon (an Image element) as its content.</summary>
    Public Class IconButton
        Inherits System.Windows.Controls.Button

        ''' <summary>
        ''' Mirrors the Icon dependency property into the button's Content: any change to Icon,
        ''' whether through the wrapper, a binding or a style, runs IconChanged, which puts the new
        ''' value in Content.
        ''' </summary>
        Public Shared ReadOnly IconProperty As System.Windows.DependencyProperty =
            System.Windows.DependencyProperty.Register(NameOf(Icon), GetType(Object), GetType(IconButton), New System.Windows.PropertyMetadata(Nothing, AddressOf IconChanged))

        Public Property Icon As Object
            Get
                Return GetValue(IconProperty)
            End Get
            Set(value As Object)
                SetValue(IconProperty, value)
            End Set
        End Property

        Private Shared Sub IconChanged(aoButton As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
            ' Setting Icon to Nothing clears Content too; the cast holds because this callback is
            ' registered only for IconButton.
            CType(aoButton, IconButton).Content = e.NewValue
        End Sub

    End Class

End Namespace
