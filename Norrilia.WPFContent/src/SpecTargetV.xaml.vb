' Declares a sealed WPF user control that adds no code of its own.
Option Strict On
Option Explicit On

Public NotInheritable Class SpecTargetV
   Inherits System.Windows.Controls.UserControl
End Class
