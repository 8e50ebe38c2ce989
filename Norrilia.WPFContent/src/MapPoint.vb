''' <summary>
''' Observable map point tied to a source record by DataIndex, which is fixed in the constructor.
''' Location and IsMoving raise change notifications through the base Set helper. The constructor
''' sets Location through its property, so that assignment goes through Set as well.
''' </summary>
Public Class MapPoint
    Inherits LORDATIX.ObservableObject

#Region "  Public Properties  "

    Public ReadOnly Property DataIndex As Integer

    Public Property IsMoving As Boolean
        Get
            Return mIsMoving
        End Get
        Set
            MyBase.Set(mIsMoving, Value, "IsMoving")
        End Set
    End Property
    Private mIsMoving As Boolean

    Public Property Location As Telerik.Windows.Controls.Map.Location
        Get
            Return mLocation
        End Get
        Set
            MyBase.Set(mLocation, Value, "Location")
        End Set
    End Property
    Private mLocation As Telerik.Windows.Controls.Map.Location

#End Region

#Region "  Constructor  "

    Public Sub New(aiDataIndex As Integer, aoLocation As Telerik.Windows.Controls.Map.Location)
        DataIndex = aiDataIndex
        Location = aoLocation
    End Sub

#End Region

End Class
