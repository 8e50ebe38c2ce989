' Wraps one SpecThreshold for editing as a grid row. Each setter passes a changed value straight
' to the matching model field, with no loading flag or validation step. The constructor only
' stores the model and rejects Nothing, so the bindable fields stay at their defaults until
' something assigns them.
Imports System.Drawing

Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers

Public NotInheritable Class SpecThresholdCategoryVM
   Inherits ViewModelBase2


   Public Property Name As String
      Get
         Return mName
      End Get
      Set
         If (SetProperty(mName, Value, "Name")) Then
            Me.Model.Name.SetValue(Value)
         End If
      End Set
   End Property
   Private mName As String

   Public Property Comparison As LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)
      Get
         Return mComparison
      End Get
      Set
         If (SetProperty(mComparison, Value, "Comparison")) Then
            Me.Model.Comparison.SetValue(Me.Comparison.Value)
         End If
      End Set
   End Property
   Dim mComparison As LORDATIX.UI.Win.ListItem(Of Norrilia.Readers.eComparison)

   Public Property SelectedColor As ColorVM
      Get
         Return mSelectedColor
      End Get
      Set
         If (SetProperty(mSelectedColor, Value, "SelectedColor")) Then
            ' The brush colour is packed into an ARGB integer by Extensions.ToARGB and turned into
            ' a System.Drawing colour for the model.
            Me.Model.Color.SetValue(System.Drawing.Color.FromArgb(Extensions.ToARGB(Value.Brush.Color)))
         End If
      End Set
   End Property
   Dim mSelectedColor As ColorVM


   Public Property Threshold As Single
      Get
         Return mThreshold
      End Get
      Set
         If (SetProperty(mThreshold, Value, "Threshold")) Then
            Me.Model.Threshold.SetValue(Value)
         End If
      End Set
   End Property
   Dim mThreshold As Single

   Friend ReadOnly Property Model As SpecThreshold
   Public Sub New(ByVal aoModel As SpecThreshold)
      If (aoModel Is Nothing) Then
         Throw New ArgumentNullException("aoModel")
      End If

      Me._Model = aoModel
   End Sub
End Class
