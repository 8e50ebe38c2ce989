Partial Public NotInheritable Class StationSelectionV
    Inherits System.Windows.Controls.UserControl
    
End Class
