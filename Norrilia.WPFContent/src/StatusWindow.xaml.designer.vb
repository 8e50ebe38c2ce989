Partial Public Class StatusV
    Inherits System.Windows.Window
    
End Class
