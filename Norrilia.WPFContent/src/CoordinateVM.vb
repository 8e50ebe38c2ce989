' Bindable coordinate pair whose setters raise change notifications through ObservableObject.Set.
' GeometryVM creates one for each converted point.
Imports LORDATIX

Public NotInheritable Class CoordinateVM
    Inherits ObservableObject

#Region " Properties "
    Private mNorthing As Double
    Public Property Northing As Double
        Get
            Return Me.mNorthing
        End Get
        Set(ByVal value As Double)
            Me.Set(Me.mNorthing, value, "Northing")
        End Set
    End Property
    Private mEasting As Double
    Public Property Easting As Double
        Get
            Return Me.mEasting
        End Get
        Set(ByVal value As Double)
            Me.Set(Me.mEasting, value, "Easting")
        End Set
    End Property
#End Region

#Region " Constructors "
    Public Sub New()
    End Sub

#End Region

End Class
