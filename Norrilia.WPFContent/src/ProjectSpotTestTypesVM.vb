Imports LORDATIX
Imports Norrilia.Common

''' <summary>
''' The project settings page of the project's spot test types: name and comments are edited on a
''' copy (through SpotTestTypeCollectionVM); Changed tells whether the copy differs from the project's
''' set, and UpdateModel writes it back.
''' </summary>
Public NotInheritable Class ProjectSpotTestTypesVM
    Inherits ObservableObject

    Private ReadOnly Property Model As SpotTestTypeCollection
    Private ReadOnly Property Working As SpotTestTypeCollection

    Public ReadOnly Property Collection As SpotTestTypeCollectionVM

    Public Property Changed As Boolean
        Get
            Return mbChanged
        End Get
        Private Set(value As Boolean)
            [Set](mbChanged, value)
        End Set
    End Property
    Private mbChanged As Boolean

    Public Sub New(aoModel As SpotTestTypeCollection)
        Model = aoModel
        Working = aoModel.DeepCopy(False)
        Collection = New SpotTestTypeCollectionVM(Working)
        AddHandler Collection.PropertyChanged, Sub(sender, e) Changed = (Working.Name <> Model.Name OrElse Working.Comments <> Model.Comments)
    End Sub

    Public Sub UpdateModel()
        Model.SyncFrom(Working)
        Changed = False
    End Sub

End Class
