Option Explicit On

Imports System.Windows

''' Interaction logic for AddFilesResultsV.xaml
Partial Public NotInheritable Class AddFilesResultsV

#Region "Constructor"

    ''' Constructor
    Public Sub New()

        InitializeComponent()

    End Sub

#End Region

#Region "Private Methods"

    ''' Ok button clicked.  Close the window...
    Private Sub OkClickHandler(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Closes without setting DialogResult. This window only shows the results and returns
        ' nothing to act on.
        Me.Close()

    End Sub

#End Region

End Class  'AddFilesResultsV
