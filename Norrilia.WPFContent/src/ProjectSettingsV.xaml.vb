' Code-behind for a dialog window. After the window closes, ChangesAccepted tells the caller
' whether OK was pressed. Cancel simply closes the window and leaves the property False.
Imports LORDATIX.UI.Win

        
Partial Public NotInheritable Class ProjectSettingsV
    Inherits WPFDialogWindow
        
    Public Sub New()
        
        ' This call is required by the designer.
        InitializeComponent()

    End Sub
  
   
    Public Property ChangesAccepted As Boolean
    
    
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        
        Close()
        
    End Sub
    
    
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        
        ChangesAccepted = True
        
        Close()
        
    End Sub
    
    
End Class
'ProjectSettingsV
'============================================================================
