' Sealed WPF user control whose constructor loads its paired XAML markup through
' InitializeComponent.
Imports System.Windows.Controls

Public NotInheritable Class FilterNameTemplateAashtoV
    Inherits UserControl


#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

End Class
